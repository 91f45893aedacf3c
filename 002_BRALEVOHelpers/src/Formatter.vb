''' <summary>
''' Turns a byte count into text such as "1.5 MB". It picks the unit by rounding the base-1000
''' logarithm of the absolute size, and handles zero separately because its logarithm is minus
''' infinity. For example, 600,000 gives power 1.93, which rounds to 2 and shows as "0.6 MB".
''' </summary>
Public Module Formatter

    ''' <summary>
    ''' format byte-sizes.
    ''' </summary>
    Public Function ByteSize(ByVal size As Long) As String
        Static units() As String = {"B", "KB", "MB", "GB", "TB", "PB", "EB", "ZB", "YB"}
        If size = 0 Then
            Return String.Format("{0}{1:0.#} {2}", Nothing, 0, units(0))
        End If

        'to avoid exception if the value is Long.MinValue 
        'because Math.Abs(Long.MinValue) returns exception
        Dim absSize As Double = Math.Abs(CDbl(size))
        Dim fpPower As Double = Math.Log(absSize, 1000)
        Dim intPower As Integer = CInt(fpPower)
        Dim iUnit As Integer
        If intPower >= units.Length Then
            iUnit = units.Length - 1
        Else
            iUnit = intPower
        End If
        Dim normSize As Double = absSize / Math.Pow(1000, iUnit)

        Return String.Format("{0}{1:0.#} {2}", If(size < 0, "-", Nothing), normSize, units(iUnit))
    End Function

End Module
