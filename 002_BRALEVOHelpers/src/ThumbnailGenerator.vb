' Scales images into thumbnails with GDI+. ResizeAndCropAndCenter keeps the aspect ratio and, when
' both sides are given, centres the result on a canvas of that size. CreateThumbnail scales by the
' longer side onto white, disposes its source and returns Nothing on any error. The file overload
' loads a bitmap and passes it to CreateThumbnail.
Imports System.Drawing
Imports System.Drawing.Imaging

Public Class ThumbnailGenerator

    Public Shared Function ResizeAndCropAndCenter(image As Image, width As Integer, height As Integer) As Image
        Dim destImage As System.Drawing.Image
        Dim MyImage As System.Drawing.Image = image
        Dim Myg As System.Drawing.Graphics
        Dim mysuite As Integer = 0
        Dim mysuite2 As Integer = 0
        ' A zero side means fit the other side only: 800x600 at width 200 gives 600/(800/200) =
        ' 150, so 200x150. Quotients are rounded into Integer.
        If (height = 0) Then
            mysuite = width
            mysuite2 = MyImage.Height / (MyImage.Width / width)
        Else
            If (width = 0) Then
                mysuite2 = height
                mysuite = MyImage.Width / (MyImage.Height / height)
            Else
                ' With both sides given, the image's longer side picks the side to match. The
                ' scaled image can overflow the box: 800x600 into 100x50 gives 100x75.
                If (MyImage.Width > MyImage.Height) Then
                    mysuite = width 'si la imagen es mas ancha que alta
                    mysuite2 = MyImage.Height / (MyImage.Width / width)
                Else
                    mysuite2 = height 'si la imagen es mas alta que ancha
                    mysuite = MyImage.Width / (MyImage.Height / height)
                End If
            End If
        End If
        Dim x As Integer = 0
        Dim y As Integer = 0
        ' Offsets centre the image and go negative when it overflows: 100x75 on 100x50 gives y =
        ' -12.5, rounded to -12, which crops top and bottom.
        If (width > 0 And height > 0) Then
            destImage = New System.Drawing.Bitmap(width, height)
            x = (width - mysuite) / 2
            y = (height - mysuite2) / 2
        Else
            destImage = New System.Drawing.Bitmap(mysuite, mysuite2)
        End If
        Myg = System.Drawing.Graphics.FromImage(destImage)
        Myg.InterpolationMode = System.Drawing.Drawing2D.InterpolationMode.HighQualityBicubic
        Myg.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.HighQuality
        Myg.PixelOffsetMode = System.Drawing.Drawing2D.PixelOffsetMode.HighQuality
        Myg.CompositingQuality = System.Drawing.Drawing2D.CompositingQuality.HighQuality
        Myg.DrawImage(MyImage, x, y, mysuite, mysuite2)
        Myg.Dispose()

        Dim myEncoders() As ImageCodecInfo = System.Drawing.Imaging.ImageCodecInfo.GetImageEncoders
        Dim myEncoderParameters As EncoderParameters = New EncoderParameters(1)
        myEncoderParameters.Param(0) = New EncoderParameter(System.Drawing.Imaging.Encoder.Quality, 100L)
        Return destImage
    End Function

    Public Shared Function CreateThumbnail(loBMP As Bitmap, lnWidth As Integer, lnHeight As Integer) As Bitmap

        Dim bmpOut As Bitmap = Nothing

        Try

            Dim loFormat As System.Drawing.Imaging.ImageFormat = loBMP.RawFormat

            Dim lnRatio As Decimal
            Dim lnNewWidth As Integer = 0
            Dim lnNewHeight As Integer = 0

            ' Handle zero images and other bad things
            If loBMP.Width > loBMP.Height Then
                ' Decimal ratio avoids integer division: 1024x768 at width 200 gives 0.1953125 and
                ' height 150. Square images take the height branch.
                lnRatio = CDec(lnWidth) / CDec(loBMP.Width)
                lnNewWidth = lnWidth
                Dim lnTemp As Decimal = loBMP.Height * lnRatio
                ' Truncation can reach 0 for very thin images, so the side is clamped to at least
                ' 1 pixel.
                lnNewHeight = Convert.ToInt32(Math.Truncate(lnTemp))
                If lnNewHeight = 0 Then
                    lnNewHeight = 1
                End If
            Else
                lnRatio = CDec(lnHeight) / CDec(loBMP.Height)
                lnNewHeight = lnHeight
                Dim lnTemp As Decimal = loBMP.Width * lnRatio
                lnNewWidth = Convert.ToInt32(Math.Truncate(lnTemp))
                If lnNewWidth = 0 Then
                    lnNewWidth = 1
                End If
            End If

            bmpOut = New Bitmap(lnNewWidth, lnNewHeight)
            Dim g As Graphics = Graphics.FromImage(bmpOut)
            g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
            ' The white fill shows wherever the source is transparent.
            g.FillRectangle(Brushes.White, 0, 0, lnNewWidth, lnNewHeight)
            g.DrawImage(loBMP, 0, 0, lnNewWidth, lnNewHeight)
            g.Dispose()

            ' The source is disposed only here, after drawing succeeds, so callers must not use it
            ' afterwards.
            loBMP.Dispose()
        Catch ex As Exception
            ' Any failure, such as zero target sizes, returns Nothing instead of throwing.
            Return Nothing
        End Try

        Return bmpOut

    End Function

    Public Shared Function CreateThumbnail(lcFilename As String, lnWidth As Integer, lnHeight As Integer) As Bitmap
        ' A missing or unreadable file throws here, outside any handler, so the exception reaches
        ' the caller.
        Dim loBMP As New Bitmap(lcFilename)
        Dim bmpOut As Bitmap = CreateThumbnail(loBMP, lnWidth, lnHeight)
        ' The overload disposes the loaded bitmap only on success; this one loaded it, so it frees it on failure too.
        If bmpOut Is Nothing Then loBMP.Dispose()
        Return bmpOut
    End Function

End Class
