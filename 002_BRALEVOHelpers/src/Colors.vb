Imports System
Imports System.Drawing
Imports System.Runtime.InteropServices

Public Module Colors
    ''' <summary>
    ''' Gets the color as a HTML color like #F47D29
    ''' </summary>
    Public Function ColorInHTML(ByVal inp As Color) As String
        Try
            Return ColorTranslator.ToHtml(inp)
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Generates a random color
    ''' </summary>
    ''' <param name="alpha">-1 for a random alpha value or any other value 0 - 255</param>
    Public Function GetRandomColor(Optional ByVal alpha As Integer = -1) As Color
        Dim r, g, b, a As Integer
        Randomize()
        If alpha = -1 Then
            ' Rnd is below 1, so each random channel falls in 0 to 253.
            a = Int((254 * Rnd()) + 0)
        Else
            ' Color.FromArgb throws if a given alpha is outside 0 to 255.
            a = alpha
        End If
        Randomize()
        r = Int((254 * Rnd()) + 0)
        Randomize()
        g = Int((254 * Rnd()) + 0)
        Randomize()
        b = Int((254 * Rnd()) + 0)
        Return Color.FromArgb(a, r, g, b)
    End Function

    ''' <summary>
    ''' Returns the best foreground color if you give a background color
    ''' </summary>
    Public Function GetForeColor(ByVal backColor As Color) As Color
        ' ToWin32 packs the colour as 0x00BBGGRR, so red is the low byte and alpha is ignored.
        Dim rgb As Int32 = ColorTranslator.ToWin32(backColor)
        Dim r As Int32
        Dim g As Int32
        Dim b As Int32
        r = rgb And &HFF
        g = (rgb And &HFF00) / &H100
        b = (rgb And &HFF0000) / &H10000
        ' For #F47D29 this gives 244*0.3 + 125*0.59 + 41*0.11 = 151.46, which is above 128, so the
        ' text colour is black.
        Dim yy As Double = CDbl((r * 0.3) + (g * 0.59) + (b * 0.11))
        If yy > 128 Then
            Return System.Drawing.Color.Black
        Else
            Return System.Drawing.Color.White
        End If
    End Function

    ''' <summary>
    ''' Gets the color from a HTML color like #F47D29
    ''' </summary>
    Public Function GetColorFromHTML(ByVal inp As String) As Color
        Try
            Return ColorTranslator.FromHtml(inp)
        Catch ex As Exception
            ' Unparsable input gives Color.Empty instead of an exception.
            Return Color.Empty
        End Try
    End Function
End Module
