' Bitmap helpers that turn an image into 1-bit black and white by thresholding its summed colour
' bytes, shrink it to fit within bounds, round-trip it through BMP bytes, and redraw it into a
' fresh bitmap. ToBitonal, ScaleImage and ReleaseBitmapLock dispose the bitmap passed in and
' return a new one, so callers must drop their reference to the argument. ScaleImage reuses
' AsArray to re-decode its input. Both ScaleImage and ToImage leave the backing stream open for
' the bitmap they return.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices
Imports System.IO

Namespace Imaging
Friend Module Extensions

    <System.Runtime.CompilerServices.Extension()> _
    Public Function ToBitonal(image As Bitmap) As Bitmap
        Dim original As Bitmap
        ' Other formats are redrawn into 32bpp premultiplied ARGB so that every pixel is four
        ' bytes in blue, green, red, alpha order, which the indexing below relies on.
        If image.PixelFormat <> PixelFormat.Format32bppPArgb Then
            original = New Bitmap(image.Width, image.Height, PixelFormat.Format32bppPArgb)
            ' Copying the source resolution lets DrawImageUnscaled, which sizes by DPI, map source
            ' pixels one to one.
            original.SetResolution(image.HorizontalResolution, image.VerticalResolution)

            Using g As Graphics = Graphics.FromImage(original)
                g.DrawImageUnscaled(image, 0, 0)
            End Using
        Else
            original = DirectCast(image.Clone(), Bitmap)
        End If
        image.Dispose()

        Dim inputData As BitmapData = original.LockBits( _
            New Rectangle(0, 0, original.Width, original.Height), _
            ImageLockMode.[ReadOnly], _
            original.PixelFormat)
        Dim byteCount As Integer = inputData.Stride * inputData.Height
        ' A VB array bound gives byteCount + 1 elements, but only byteCount bytes are copied.
        Dim inputBuffer As Byte() = New Byte(byteCount) {}

        Marshal.Copy(inputData.Scan0, inputBuffer, 0, byteCount)
        original.UnlockBits(inputData)

        Dim result As New Bitmap(original.Width, original.Height, PixelFormat.Format1bppIndexed)
        result.SetResolution(original.HorizontalResolution, original.VerticalResolution)

        Dim resData As BitmapData = result.LockBits( _
            New Rectangle(0, 0, result.Width, result.Height), _
            ImageLockMode.[WriteOnly], _
            PixelFormat.Format1bppIndexed)
        byteCount = resData.Stride * resData.Height
        Dim resBuffer As Byte() = New Byte(byteCount) {}
        Dim blue As Byte = 0
        Dim inputIndex As Integer = 0
        Dim outputIndex As Integer = 0
        Dim outputByte As Byte = 0
        Dim mask As Integer = 0
        Dim height As Integer = original.Height
        Dim width As Integer = original.Width
        Dim limit As Integer = 500


        For y As Integer = 0 To height - 1
            ' Rows start at stride offsets because the stride can include padding beyond the pixel
            ' bytes.
            inputIndex = y * inputData.Stride
            outputIndex = y * resData.Stride
            outputByte = 0
            ' Bits fill from the most significant end, so the leftmost pixel of each group of
            ' eight lands in bit 128.
            mask = 128

            For x As Integer = 0 To width - 1
                ' Premultiplied colour bytes are already scaled by alpha, so fully transparent
                ' pixels sum to zero and stay unset.
                blue = inputBuffer(inputIndex)
                Dim green As Integer = inputBuffer(inputIndex + 1)
                Dim red As Integer = inputBuffer(inputIndex + 2)
                ' Sums the blue, green and red bytes 0 to 2 of the pixel, leaving out alpha; above
                ' 500 the bit is set, e.g. 200+200+255=655 sets it.
                Dim sum As Integer = blue + green + red

                If sum > limit Then
                    outputByte += CByte(mask)

                End If

                If mask = 1 Then
                    resBuffer(outputIndex) = outputByte
                    outputIndex += 1
                    outputByte = 0
                    mask = 128
                Else
                    mask >>= 1
                End If

                inputIndex += 4
            Next

            ' Flushes a partial last byte: with width 10, eight pixels fill one byte and the
            ' remaining two leave mask at 32, so that byte is written here.
            If mask <> 128 Then
                resBuffer(outputIndex) = outputByte
            End If

        Next
        Marshal.Copy(resBuffer, 0, resData.Scan0, byteCount)
        result.UnlockBits(resData)

        If original IsNot image Then
            original.Dispose()
        End If

        Return result
    End Function

    <System.Runtime.CompilerServices.Extension()> _
    Public Function ScaleImage(image As Bitmap, MaxWidth As Integer, MaxHeight As Integer) As Bitmap
        Dim ratioX As Decimal = 1
        Dim ratioY As Decimal = 1
        Dim resizeImage As Bitmap

        ' Re-decodes from BMP bytes so the input can be disposed here.
        ' The stream stays open, as the reloaded bitmap needs it for its lifetime.
        Dim ms As New MemoryStream
        Dim bytes As Byte() = AsArray(image)
        ms.Write(bytes, 0, bytes.Length)
        ms.Position = 0
        resizeImage = System.Drawing.Image.FromStream(ms)
        image.Dispose()
        image = Nothing

        ' A ratio drops below 1 only when that side exceeds its limit, and taking the smaller one
        ' keeps the aspect ratio. For example, 2000x1000 into 1000x1000 gives 0.5 and a 1000x500
        ' result, while images already within bounds come back unenlarged.
        If resizeImage.Width > MaxWidth Then ratioX = MaxWidth / resizeImage.Width
        If resizeImage.Height > MaxHeight Then ratioY = MaxHeight / resizeImage.Height

        Dim ratio As Decimal = Math.Min(ratioX, ratioY)

        If ratio < 1 Then
            Dim newImage = New Bitmap(CInt(resizeImage.Width * ratio), CInt(resizeImage.Height * ratio), PixelFormat.Format24bppRgb)
            Dim g As Graphics = Graphics.FromImage(newImage)
            g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBilinear
            g.DrawImage(resizeImage, New Rectangle(0, 0, newImage.Width, newImage.Height), 0, 0, resizeImage.Width, resizeImage.Height, GraphicsUnit.Pixel)
            g.Dispose()
            resizeImage.Dispose()
            Return newImage
        Else
            Return resizeImage
        End If
    End Function

    Public Function AsArray(image As Bitmap) As Byte()
        Using ms As New MemoryStream()
            ' Encodes the whole image as BMP; ScaleImage decodes these bytes back with
            ' Image.FromStream.
            image.Save(ms, ImageFormat.Bmp)
            Return ms.ToArray()
        End Using
    End Function

    <System.Runtime.CompilerServices.Extension()> _
    Public Function ToImage(array As Byte()) As Bitmap
        ' The stream stays open, as the bitmap needs it for its lifetime.
        Dim ms As New MemoryStream()
        ms.Write(array, 0, array.Length)
        ms.Position = 0
        Return Image.FromStream(ms)
    End Function

    <System.Runtime.CompilerServices.Extension()> _
    Public Function ReleaseBitmapLock(original As Bitmap) As Bitmap
        ' New Bitmap(width, height) uses 32bpp ARGB, so the copy has that format whatever the
        ' original was, and once the original is disposed the copy keeps no tie to its source.
        Dim result = New Bitmap(original.Width, original.Height)
        Dim g As Graphics = Graphics.FromImage(result)
        g.DrawImage(original, New Rectangle(0, 0, result.Width, result.Height), 0, 0, original.Width, original.Height, GraphicsUnit.Pixel)
        g.Dispose()
        original.Dispose()
        Return result
    End Function

End Module
End Namespace
