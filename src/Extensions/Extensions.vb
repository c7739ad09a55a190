Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D

Namespace Extensions
Public Module Extensions

#Region "Image Conversion"


    ' Converts the image to a 1bpp bitonal image. A pixel is set when the sum of
    ' its sampled channel bytes exceeds the threshold.
    <System.Runtime.CompilerServices.Extension()>
    Public Function ToBitonal(ByVal image As Bitmap) As Bitmap
        ' Each pixel is 4 bytes in this format, and the loop below depends on that layout.
        Dim pf32bppPargb As PixelFormat = PixelFormat.Format32bppPArgb
        Dim converted As Bitmap = Nothing
        If image.PixelFormat <> pf32bppPargb Then
            converted = New Bitmap(image.Width, image.Height, pf32bppPargb)
            converted.SetResolution(image.HorizontalResolution, image.VerticalResolution)
            Using g As Graphics = Graphics.FromImage(converted)
                g.DrawImageUnscaled(image, 0, 0)
            End Using
        Else
            converted = CType(image.Clone(), Bitmap)
        End If

        ' Dispose without waiting for GC.
        image.Dispose()

        ' Read image data.
        Dim data As BitmapData = converted.LockBits(
           New Rectangle(0, 0, converted.Width, converted.Height),
           ImageLockMode.[ReadOnly],
           converted.PixelFormat)
        Dim length As Integer = data.Stride * data.Height
        Dim vals() As Byte = New Byte(length) {}
        Marshal.Copy(data.Scan0, vals, 0, length)
        converted.UnlockBits(data)

        ' Create output bitonal image.
        Dim bitonal As New Bitmap(converted.Width, converted.Height, PixelFormat.Format1bppIndexed)
        bitonal.SetResolution(converted.HorizontalResolution, converted.VerticalResolution)

        ' Get access to output image data.
        Dim bitonalData As BitmapData = bitonal.LockBits(
           New Rectangle(0, 0, bitonal.Width, bitonal.Height),
           ImageLockMode.[WriteOnly],
           PixelFormat.Format1bppIndexed)
        length = bitonalData.Stride * bitonalData.Height
        Dim bits() As Byte = New Byte(length) {}

        ' Process image on a byte by byte basis (4 bytes represent a pixel).
        Dim iIn As Integer = 0, iOut As Integer = 0,
            bOut As Byte = 0, bMask As Integer = 0, nHeight As Integer = converted.Height,
            nWidth As Integer = converted.Width, nThreshold As Integer = 500, nVal As Integer = 0,
            nValG As Integer, nValB As Integer, nValR As Integer

        ' The outer loop runs once per row of the converted image, and the inner loop once per
        ' pixel in that row.
        For y As Integer = 0 To nHeight - 1
            iIn = y * data.Stride
            iOut = y * bitonalData.Stride
            bOut = 0
            bMask = 128
            For x As Integer = 0 To nWidth - 1
                ' Mimic RGB to monochrome conversion - gimp docs. The bytes of a pixel are
                ' blue, green, red and alpha; alpha is left out.
                nValG = vals(iIn + 1)
                nValB = vals(iIn)
                nValR = vals(iIn + 2)
                nVal = nValG + nValB + nValR
                If nVal > nThreshold Then bOut += CByte(bMask)
                ' Bits are packed high bit first, eight pixels to a byte. The byte is written and
                ' reset after the lowest bit.
                If bMask = 1 Then
                    bits(iOut) = bOut
                    iOut += 1
                    bOut = 0
                    bMask = 128
                Else
                    bMask = bMask >> 1
                End If
                iIn += 4
            Next

            ' Writes the partly filled last byte of a row whose width is not a multiple of 8. Each
            ' row then starts fresh at its own stride.
            If bMask <> 128 Then
                bits(iOut) = bOut
            End If
        Next

        ' Write output image.
        Marshal.Copy(bits, 0, bitonalData.Scan0, length)
        bitonal.UnlockBits(bitonalData)

        If converted IsNot image Then
            converted.Dispose()
        End If

        Return bitonal
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Function ScaleImage(ByVal image As Bitmap, ByVal MaxWidth As Integer, ByVal MaxHeight As Integer) As Bitmap

        Dim scaleWidth As Decimal = 1
        Dim scaleHeight As Decimal = 1
        Dim actualBitmap As Bitmap
        ' Re-encodes the input as BMP and reloads it, then disposes the input. The result is never
        ' the caller's instance.
        ' The stream stays open, as the reloaded bitmap needs it for its lifetime.
        Dim ms As New MemoryStream
        Dim bitmapAsByteArray() As Byte = image.AsArray
        ms.Write(bitmapAsByteArray, 0, bitmapAsByteArray.Length)
        ms.Position = 0
        actualBitmap = CType(Drawing.Image.FromStream(ms), Bitmap)
        image.Dispose() : image = Nothing

        If actualBitmap.Width > MaxWidth Then scaleWidth = CType(MaxWidth / actualBitmap.Width, Decimal)
        If actualBitmap.Height > MaxHeight Then scaleHeight = CType(MaxHeight / actualBitmap.Height, Decimal)

        ' The smaller ratio keeps the aspect ratio. For example, 2000x1000 into a 1000x1000 limit
        ' gives 0.5 and a 1000x500 result.
        Dim scale = Math.Min(scaleWidth, scaleHeight)
        If scale < 1 Then
            ' The scaled copy is 24bpp, so any alpha channel is dropped.
            Dim newBitmap = New Bitmap(Convert.ToInt32(actualBitmap.Width * scale), Convert.ToInt32(actualBitmap.Height * scale), PixelFormat.Format24bppRgb)
            Dim graphic = Graphics.FromImage(newBitmap)

            graphic.InterpolationMode = InterpolationMode.HighQualityBilinear
            graphic.DrawImage(actualBitmap, New Rectangle(0, 0, newBitmap.Width, newBitmap.Height), 0, 0, actualBitmap.Width, actualBitmap.Height, GraphicsUnit.Pixel)
            graphic.Dispose()
            actualBitmap.Dispose()
            Return newBitmap
        End If
        Return actualBitmap
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Function AsArray(ByVal image As Bitmap) As Byte()
        Using imageStream As New MemoryStream
            image.Save(imageStream, ImageFormat.Bmp)
            Return imageStream.ToArray
        End Using
    End Function

    ''' <summary>
    ''' This is just a shortcut to convert from System.Convert
    ''' </summary>
    ''' <param name="encodedImage"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <System.Runtime.CompilerServices.Extension()>
    Public Function AsArray(ByVal encodedImage As String) As Byte()
        ' Invalid Base64 throws a FormatException.
        Return Convert.FromBase64String(encodedImage)
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Function ToImage(ByVal array As Byte()) As Bitmap
        ' The stream stays open, as the bitmap needs it for its lifetime.
        Dim ms As New MemoryStream
        ms.Write(array, 0, array.Length)
        ms.Position = 0
        Return CType(Drawing.Image.FromStream(ms), Bitmap)
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Function ReleaseBitmapLock(ByVal original As Bitmap) As Bitmap
        Dim newBitMap As New Bitmap(original.Width, original.Height)
        Dim UnlockGraphic As Graphics = Graphics.FromImage(newBitMap)
        UnlockGraphic.DrawImage(original, New Rectangle(0, 0, newBitMap.Width, newBitMap.Height), 0, 0, original.Width, original.Height, GraphicsUnit.Pixel)
        UnlockGraphic.Dispose()
        ' The original is disposed once it has been drawn into the new bitmap.
        original.Dispose()
        Return newBitMap
    End Function

#End Region

End Module
End Namespace
