' Image helpers built on System.Drawing that detect an image's format and content type, convert
' between images, PNG byte arrays and data URIs, choose a readable text colour, and resize, crop,
' round or reflect images. Format detection feeds the content-type lookup, which together with
' ImageToByteArray feeds ToDataURI. IsValidImage relies on ByteArrayToImage returning Nothing for
' bytes it cannot decode. Each resize, crop and effect function draws the source into a new bitmap
' with bicubic interpolation, disposes its Graphics and returns the new image for the caller to
' own. The one exception is ResizeImage given no size, which returns the source itself.
Imports System.IO
Imports System.Drawing
Imports System.Drawing.Imaging

Public Module ImageFunctions

#Region "   Detect things about an image   "
    ''' <summary>
    ''' given an Image Return the type of image file - 2016/06/20
    ''' </summary>
    Public Function GetImageExtension(image As Image) As String
        ' A null image gives an empty extension instead of an exception, so callers downstream
        ' receive an empty string.
        If image Is Nothing Then Return ""
        Dim fileExt As String = ""

        ' RawFormat is the format the image was decoded from, and ImageFormat.Equals compares
        ' format GUIDs. The checks run in order and the first match wins.
        If ImageFormat.Bmp.Equals(image.RawFormat) Then
            fileExt = ".bmp"
        ElseIf ImageFormat.Emf.Equals(image.RawFormat) Then
            fileExt = ".emf"
        ElseIf ImageFormat.Exif.Equals(image.RawFormat) Then
            fileExt = ".exif"
        ElseIf ImageFormat.Gif.Equals(image.RawFormat) Then
            fileExt = ".gif"
        ElseIf ImageFormat.Icon.Equals(image.RawFormat) Then
            fileExt = ".ico"
        ElseIf ImageFormat.Jpeg.Equals(image.RawFormat) Then
            fileExt = ".jpg"
        ElseIf ImageFormat.MemoryBmp.Equals(image.RawFormat) Then
            ' MemoryBmp is the RawFormat of bitmaps built in memory rather than decoded, such as
            ' those the resize functions here return, so those images report as .bmp.
            fileExt = ".bmp"
        ElseIf ImageFormat.Png.Equals(image.RawFormat) Then
            fileExt = ".png"
        ElseIf ImageFormat.Tiff.Equals(image.RawFormat) Then
            fileExt = ".tiff"
        ElseIf ImageFormat.Wmf.Equals(image.RawFormat) Then
            fileExt = ".wmf"
        Else
            fileExt = ""
        End If

        Return fileExt


    End Function

    Public Function GetImageContentType(image As Image) As String
        If image Is Nothing Then Return ""
        ' The content type is derived from the extension, not from the image bytes, so it follows
        ' the mapping above. For example, a JPEG gives ".jpg", which is then passed to
        ' Core.GetContentType.
        Dim imageExt As String = GetImageExtension(image)
        Dim imageContentType As String = Core.GetContentType(imageExt)

        Return imageContentType

    End Function

    Public Function ToDataURI(image As Image) As String
        ' A null image yields an empty content type and Nothing for the bytes, and both go to
        ' Core.ToDataURI as they are.
        Dim imageContentType As String = GetImageContentType(image)
        Dim bytes = ImageToByteArray(image)
        Return Core.ToDataURI(imageContentType, bytes)
    End Function

    ''' <summary>
    ''' ..get the content type of the file and decide if it is image
    ''' this is probably not the best way to do this
    ''' </summary>
    Public Function IsImageFile(ByVal [file] As String, Optional ByVal UseExtentionToDetermine As Boolean = True) As Boolean
        ' Only the name is examined and the file is never opened. Path.GetExtension keeps the
        ' leading dot and the case, so "photo.JPG" gives ".JPG".
        Dim contentType As String = Core.GetContentType(Path.GetExtension([file]))
        If UseExtentionToDetermine = True Then
            ' String.Contains is case-sensitive, so the returned content type must contain
            ' lowercase "image".
            If contentType.Contains("image") Then
                Return True
            Else
                Return False
            End If
        End If
    End Function


    Public Function IsValidImage(bytes() As Byte) As Boolean
        Try
            ' ByteArrayToImage already turns null input and decode failures into Nothing, so those
            ' cases give False here.
            Return (ByteArrayToImage(bytes) IsNot Nothing)
        Catch ex As ArgumentException
            Return False
        End Try
    End Function
#End Region

#Region "   Calculate things about an image  "
    ''' <summary>
    ''' Returns black for light colours and white for dark ones by comparing the weighted luminance
    ''' 0.3R + 0.59G + 0.11B against 128.
    ''' </summary>
    Public Function GetContrastColor(color As Color) As Color
        ' Counting the perceptive luminance - human eye favors green color... 
        Dim iColor As Integer = ColorTranslator.ToWin32(color)
        ' ToWin32 packs the colour as 0x00BBGGRR, so red is the low byte. Masking and dividing by
        ' 256 or 65536 moves green and blue down to 0-255, and alpha is dropped.
        Dim nRed As Integer = iColor And &HFF
        Dim nGreen As Integer = CInt((iColor And &HFF00L) / 256)
        Dim nBlue As Integer = CInt((iColor And &HFF0000) / 65536)

        ' For example, yellow (255,255,0) scores 76.5 + 150.45 = 226.95, which is above 128, so
        ' the result is black. Navy (0,0,128) scores 14.08, so the result is white.
        Return If(nRed * 0.3 + nGreen * 0.59 + nBlue * 0.11 > 128, Color.Black, Color.White)
    End Function
#End Region

#Region "   Conversion methods for data: ImageToByteArray, ByteArrayToImage, ToDataURL, etc.  "
    ''' <summary>
    ''' Returns null if imageIn is nothing.
    ''' Sends back byteArray in PNG format
    ''' </summary>
    Public Function ImageToByteArray(ByVal imageIn As System.Drawing.Image) As Byte()

        If imageIn Is Nothing Then
            Return Nothing
        End If

        Dim ms As New MemoryStream()

        ' The image is re-encoded as PNG whatever its source format, so a JPEG comes back as PNG
        ' bytes.
        imageIn.Save(ms, System.Drawing.Imaging.ImageFormat.Png)

        Return ms.ToArray()
    End Function

    ''' <summary>
    ''' Returns null if byteArrayIn is null or DbNull. Returns null if failed to process image, probably a transformation error
    ''' </summary>
    Public Function ByteArrayToImage(ByVal byteArrayIn() As Byte) As Image
        If byteArrayIn Is Nothing Or byteArrayIn Is DBNull.Value Then
            Return Nothing
        End If

        ' The stream is not disposed here because a GDI+ image decoded from a stream needs that
        ' stream for as long as the image is used.
        Dim ms As New MemoryStream(byteArrayIn)

        ' Any decode failure returns Nothing instead of throwing, including bytes that are not an
        ' image, for which FromStream raises ArgumentException.
        Try
            Dim returnImage As System.Drawing.Image = System.Drawing.Image.FromStream(ms)
            Return returnImage
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

#Region "   oldipmlementation   "

    ''' <summary>
    ''' Tells CropImage where to place the overflowing side. Top and Bottom apply only to vertical
    ''' overflow and Left and Right only to horizontal overflow; any other case centres.
    ''' </summary>
    Public Enum AnchorPosition
        Top
        Bottom
        Left
        Right
    End Enum
    ''' <summary>
    ''' do not inject into ipmage functions, cannot proportinately reduce a .jpg as you want a fixed width/height?  - 2014/10/07
    ''' </summary>
    Public Function ResizeAndCropAndCenter(image As Image, width As Integer, height As Integer) As Image

        Dim sourceWidth As Int32 = image.Width
        Dim sourceHeight As Int32 = image.Height

        Dim destWidth As Int32 = 0
        Dim destHeight As Int32 = 0

        ' With height 0 the width is fixed and the height follows the source ratio, so 800x600 at
        ' width 200 gives 200x150 on a canvas of that same size with no offset. At least one side
        ' must be positive, because with both 0 the canvas size becomes 0 and Bitmap rejects it.
        If height = 0 Then
            destWidth = width
            destHeight = CInt(sourceHeight / (sourceWidth / width))
        ElseIf width = 0 Then
            destHeight = height
            destWidth = CInt(sourceWidth / (sourceHeight / height))
        Else
            ' A source wider in ratio than the box fills the height, any other fills the width.
            ' For example, 800x600 into 200x200 draws at 267x200, x = -34.
            If sourceWidth * height > sourceHeight * width Then
                destHeight = height
                destWidth = CInt(sourceWidth / (sourceHeight / height))
            Else
                destWidth = width
                destHeight = CInt(sourceHeight / (sourceWidth / width))
            End If
        End If

        Dim g As Graphics

        Dim destinationImage As Image
        Dim destinationX As Int32 = 0
        Dim destinationY As Int32 = 0

        ' The canvas takes the box size, with the image centred on it, only when both sides are
        ' given. The negative offset on the overflowing side then trims that side equally from
        ' both edges.
        If width > 0 And height > 0 Then
            destinationImage = New Bitmap(width, height)
            destinationX = CInt((width - destWidth) / 2)
            destinationY = CInt((height - destHeight) / 2)
        Else
            destinationImage = New Bitmap(destWidth, destHeight)
        End If

        ' The Graphics is disposed before returning, and the source image is only read.
        g = Graphics.FromImage(destinationImage)

        ' Do some high quality resizing
        g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
        g.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
        g.PixelOffsetMode = Drawing2D.PixelOffsetMode.HighQuality
        g.CompositingQuality = Drawing2D.CompositingQuality.HighQuality
        ' Draw the image on the canvas at the prescribed x and y coords.
        g.DrawImage(image, destinationX, destinationY, destWidth, destHeight)
        g.Dispose()

        Return destinationImage

    End Function


    Public Function IsContentTypeValidImage(contentType As String) As Boolean
        ' The string is lower-cased before matching, so "Image/PNG" passes and any text containing
        ' "image" counts. A null contentType throws on ToLower.
        If contentType.ToLower.Contains("image") Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' 20155/01/17 - good code, not used - http://www.vbforums.com/showthread.php?246-How-can-i-create-Round-corners
    ''' </summary>
    Function MakeRoundedCorners(ByVal im As Image, ByVal Radius As Integer) As Bitmap

        ' The function works on a same-size copy, so im is not changed.
        Dim bm As New Bitmap(im, im.Width, im.Height)

        Dim semicircleBrush = New SolidBrush(Color.Red)

        ' On each of four passes the top-left corner is filled and the bitmap is then rotated 90
        ' degrees. After four turns every corner has been filled and the original orientation is
        ' restored.
        For i As Integer = 0 To 3
            ' A Graphics each turn: one made before the loop keeps drawing on the pixels from before RotateFlip.
            Dim gr As Graphics = Graphics.FromImage(bm)
            Dim Points(2) As Point
            Points(0).X = 0 : Points(0).Y = 0
            Points(1).X = Radius : Points(1).Y = 0
            Points(2).X = 0 : Points(2).Y = Radius

            Dim Path As Drawing2D.GraphicsPath = New Drawing2D.GraphicsPath
            ' AddArc takes a bounding box, so the curve's radius is Radius / 2; for example,
            ' Radius 20 rounds each corner with a 10-pixel curve. Together with the lines along
            ' the top and left edges, the filled path covers the corner outside the arc.
            Path.AddArc(Points(0).X, Points(0).Y, Radius, Radius, 180, 90)
            Path.AddLine(Points(0).X, Points(0).Y, Points(1).X, Points(1).Y)
            Path.AddLine(Points(0).X, Points(0).Y, Points(2).X, Points(2).Y)

            gr.FillPath(semicircleBrush, Path)

            Path.Dispose()
            gr.Dispose()
            bm.RotateFlip(RotateFlipType.Rotate90FlipNone)
        Next

        semicircleBrush.Dispose()
        ' With a positive Radius, pixel (0,0) lies in a filled corner, so its colour is the fill
        ' red and MakeTransparent clears the corners.
        Dim bkcolor As Color = bm.GetPixel(0, 0)
        bm.MakeTransparent(bkcolor)

        Return bm
    End Function

    ''' <summary>
    ''' 2015/01/17 - this function is acceptable
    ''' </summary>
    Public Function CropImage(imgPhoto As Image, Width As Integer, Height As Integer, Anchor As AnchorPosition) As Image
        Dim sourceWidth As Integer = imgPhoto.Width
        Dim sourceHeight As Integer = imgPhoto.Height
        Dim sourceX As Integer = 0
        Dim sourceY As Integer = 0
        Dim destX As Integer = 0
        Dim destY As Integer = 0
        Dim destWidth As Integer = 0
        Dim destHeight As Integer = 0
        Dim nPercent As Single = 0
        Dim nPercentW As Single = 0
        Dim nPercentH As Single = 0

        ' Scales by the larger ratio so the target box is fully covered, and Anchor places the
        ' overflowing side. For example, 800x600 into 200x200 uses factor 0.333 and draws at
        ' 267x200, x = -33 when centered.
        ' A zero Width or Height takes the other side's ratio.
        If Width = 0 Then Width = CInt(sourceWidth * Height / sourceHeight)
        If Height = 0 Then Height = CInt(sourceHeight * Width / sourceWidth)
        nPercentW = CSng(Width) / CSng(sourceWidth)
        nPercentH = CSng(Height) / CSng(sourceHeight)
        ' A smaller height ratio means the source is relatively taller than the box. In that case
        ' the width is matched and the anchor places the vertical overflow; otherwise the height
        ' is matched and the anchor places the horizontal overflow.
        If nPercentH < nPercentW Then
            nPercent = nPercentW
            Select Case Anchor
                Case AnchorPosition.Top
                    destY = 0
                Case AnchorPosition.Bottom
                    ' Bottom shifts the image up by the whole overflow, so its top is cut. For
                    ' example, 600x800 into 200x200 scales by 0.333 to 200x267, and destY is
                    ' CInt(200 - 266.67) = -67.
                    destY = CInt(Height - (sourceHeight * nPercent))
                ' Any anchor other than Top or Bottom centres vertically, Left and Right included.
                Case Else
                    destY = CInt((Height - (sourceHeight * nPercent)) / 2)
            End Select
        Else
            nPercent = nPercentH
            Select Case Anchor
                Case AnchorPosition.Left
                    destX = 0
                Case AnchorPosition.Right
                    destX = CInt(Width - (sourceWidth * nPercent))
                Case Else
                    destX = CInt((Width - (sourceWidth * nPercent)) / 2)
            End Select
        End If

        destWidth = CInt(sourceWidth * nPercent)
        destHeight = CInt(sourceHeight * nPercent)

        'Change
        Dim bmPhoto As Bitmap = New Bitmap(Width, Height, Imaging.PixelFormat.Format24bppRgb)
        ' Keeps the source DPI where it has one.
        If imgPhoto.HorizontalResolution > 0 Then bmPhoto.SetResolution(imgPhoto.HorizontalResolution, imgPhoto.VerticalResolution)
        Dim grPhoto As Graphics = Graphics.FromImage(bmPhoto)
        grPhoto.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic

        ' The whole source rectangle is mapped onto the scaled destination rectangle, and whatever
        ' falls outside the bitmap is clipped, which produces the crop.
        grPhoto.DrawImage(imgPhoto,
            New Rectangle(destX, destY, destWidth, destHeight),
            New Rectangle(sourceX, sourceY, sourceWidth, sourceHeight),
            GraphicsUnit.Pixel)

        grPhoto.Dispose()

        Return bmPhoto
    End Function
    ''' <summary>
    ''' 2015/01/17 - works ok but does not take into account the resulting sizes (the height/width params) if image is bigger or smaller
    ''' </summary>
    Public Function ResizeImage(imgPhoto As Image, Width As Integer, Height As Integer, Optional BackColor As Color = Nothing) As Image

        ' Color is a structure, so comparing with Nothing tests for Color.Empty, and only an
        ' omitted or empty BackColor becomes Transparent.
        If BackColor = Nothing Then
            BackColor = Color.Transparent
        End If

        Dim sourceX As Integer = 0
        Dim sourceY As Integer = 0
        Dim sourceWidth As Integer = imgPhoto.Width
        Dim sourceHeight As Integer = imgPhoto.Height

        Dim destX As Integer = 0
        Dim destY As Integer = 0
        Dim destWidth As Integer = 0
        Dim destHeight As Integer = 0

        Dim nPercent As Single = 0
        Dim nPercentW As Single = 0
        Dim nPercentH As Single = 0

        ' The image is fitted inside the box using the smaller ratio, and the remaining space
        ' becomes BackColor bands. For example, 800x600 into 200x200 gives ratios 0.25 and 0.333,
        ' uses 0.25, and draws 200x150 at y = 25.
        nPercentW = CSng(Width) / CSng(sourceWidth)
        nPercentH = CSng(Height) / CSng(sourceHeight)
        ' A zero Width or Height borrows the other side's ratio to keep the aspect. If both are
        ' zero, the source image itself is returned rather than a copy.
        If nPercentW = 0 Then
            nPercentW = nPercentH
        End If
        If nPercentH = 0 Then
            nPercentH = nPercentW
        End If
        If nPercentH = nPercentW And nPercentW = 0 Then
            Return imgPhoto
        End If
        ' The missing side is computed from the shared ratio, so Width 0 with Height 300 on an
        ' 800x600 source gives ratio 0.5 and Width 400.
        If Width = 0 Then Width = CInt(sourceWidth * nPercentW)
        If Height = 0 Then Height = CInt(sourceHeight * nPercentH)

        If nPercentH < nPercentW Then
            nPercent = nPercentH
            ' Convert.ToInt16 limits offsets to -32768 to 32767 and rounds .5 to the nearest even
            ' number.
            destX = Convert.ToInt16((Width - (sourceWidth * nPercent)) / 2)
        Else
            nPercent = nPercentW
            destY = Convert.ToInt16((Height - (sourceHeight * nPercent)) / 2)
        End If

        destWidth = CInt(sourceWidth * nPercent)
        destHeight = CInt(sourceHeight * nPercent)

        'Change
        ' With an alpha channel, so the default Transparent back colour stays transparent.
        Dim bmPhoto As Bitmap = New Bitmap(Width, Height, Imaging.PixelFormat.Format32bppArgb)
        If imgPhoto.HorizontalResolution > 0 Then bmPhoto.SetResolution(imgPhoto.HorizontalResolution, imgPhoto.VerticalResolution)
        Dim grPhoto As Graphics = Graphics.FromImage(bmPhoto)
        ' Clearing first fills the bands beside the drawn image with BackColor.
        grPhoto.Clear(BackColor)
        grPhoto.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
        grPhoto.DrawImage(imgPhoto,
            New Rectangle(destX, destY, destWidth, destHeight),
            New Rectangle(sourceX, sourceY, sourceWidth, sourceHeight),
            GraphicsUnit.Pixel)
        grPhoto.Dispose()

        Return bmPhoto
    End Function
    ''' <summary>
    ''' 2015/01/17 - this method works ok
    ''' </summary>
    Public Function ResizeImage(imgPhoto As Image, Percent As Double) As Image
        ' Percent is on a 0-100 scale, so 50 turns 800x600 into 400x300. A value that rounds
        ' either side to 0 gives Bitmap a zero dimension, which it rejects.
        Dim nPercent As Single = CSng(Percent) / 100

        Dim sourceX As Integer = 0
        Dim sourceY As Integer = 0
        Dim sourceWidth As Integer = imgPhoto.Width
        Dim sourceHeight As Integer = imgPhoto.Height
        Dim destX As Integer = 0
        Dim destY As Integer = 0

        Dim destWidth As Integer = CInt(sourceWidth * nPercent)
        Dim destHeight As Integer = CInt(sourceHeight * nPercent)

        Dim bmPhoto As Bitmap = New Bitmap(destWidth, destHeight, Imaging.PixelFormat.Format24bppRgb)
        If imgPhoto.HorizontalResolution > 0 Then bmPhoto.SetResolution(imgPhoto.HorizontalResolution, imgPhoto.VerticalResolution)
        Dim grPhoto As Graphics = Graphics.FromImage(bmPhoto)
        grPhoto.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
        grPhoto.DrawImage(imgPhoto,
            New Rectangle(destX, destY, destWidth, destHeight),
            New Rectangle(sourceX, sourceY, sourceWidth, sourceHeight),
            GraphicsUnit.Pixel)

        grPhoto.Dispose()

        Return bmPhoto
    End Function
    ''' <summary>
    ''' 2015/01/18 - acceptable but not needed (was looking for reflection so thought this is what i wanted but did not work out)
    ''' </summary>
    Public Function DrawReflection(_Image As Image, _BackgroundColor As Color, _Reflectivity As Integer) As Image
        Dim destinationRectangle As Rectangle
        ' The output height is the image height plus a reflection of Height * Reflectivity / 255,
        ' truncated. For example, a 100-pixel image with Reflectivity 128 gives 150.2, which
        ' becomes 150. Reflectivity must be between 0 and 255, because FromArgb below uses 255
        ' minus it as an alpha.
        Dim destinationHeight As Integer = Math.Truncate(_Image.Height + (_Image.Height * (_Reflectivity / 255.0F)))
        Dim destinationBitmap As Bitmap = New Bitmap(_Image.Width, destinationHeight, Imaging.PixelFormat.Format24bppRgb)
        If _Image.HorizontalResolution > 0 Then destinationBitmap.SetResolution(_Image.HorizontalResolution, _Image.VerticalResolution)

        Using destinationGraphics As Graphics = Graphics.FromImage(destinationBitmap)
            destinationGraphics.Clear(_BackgroundColor)
            destinationGraphics.DrawImage(_Image, New Point(0, 0))
            destinationGraphics.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
            destinationRectangle = New Rectangle(0, _Image.Size.Height, _Image.Size.Width, _Image.Size.Height)

            ' Create bottom part for destination
            Dim reflectionBitmap As Bitmap
            ' The product is computed as an integer and the division by 255 yields a Double, which
            ' is rounded on assignment, so 100 * 128 / 255 = 50.2 becomes 50.
            Dim reflectionHeight As Integer = _Image.Height * _Reflectivity / 255

            reflectionBitmap = New Bitmap(_Image.Width, reflectionHeight)

            Using graphicsBottom As Graphics = Graphics.FromImage(reflectionBitmap)
                ' This copies the bottom reflectionHeight rows of the source, the part that sits
                ' nearest the mirror line.
                graphicsBottom.DrawImage(_Image, New Rectangle(0, 0, reflectionBitmap.Width, reflectionBitmap.Height), 0, _Image.Height - reflectionBitmap.Height, reflectionBitmap.Width, reflectionBitmap.Height, GraphicsUnit.Pixel)
            End Using

            ' Rotate180FlipX is equivalent to a vertical flip, which turns those rows upside down.
            reflectionBitmap.RotateFlip(RotateFlipType.Rotate180FlipX)

            ' The reflection is placed directly under the original at y equal to the image height,
            ' using the same scaled height.
            Dim reflRect As Rectangle = New Rectangle(destinationRectangle.X, destinationRectangle.Y, destinationRectangle.Width, destinationRectangle.Height * _Reflectivity / 255)
            destinationGraphics.DrawImage(reflectionBitmap, reflRect)
            reflectionBitmap.Dispose()

            ' The gradient runs downward from BackgroundColor at alpha 255 - Reflectivity to
            ' opaque BackgroundColor, so the reflection fades into the background. A higher
            ' Reflectivity leaves more of the reflection visible at its top.
            Dim linearGradientBrush As Drawing2D.LinearGradientBrush = New Drawing2D.LinearGradientBrush(reflRect, System.Drawing.Color.FromArgb(255 - _Reflectivity, _BackgroundColor), _BackgroundColor, 90, False)
            destinationGraphics.FillRectangle(linearGradientBrush, reflRect)
            linearGradientBrush.Dispose()
        End Using

        Return destinationBitmap
    End Function
#End Region

#End Region


End Module
