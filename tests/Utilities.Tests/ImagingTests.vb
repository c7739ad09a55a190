Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices
Imports Utilities.Contracts
Imports Utilities.Extensions
Imports Utilities.Imaging
Imports Xunit

Public Class ImagingTests

    ''' <summary>
    ''' Colours depend only on x, so every row is identical and the first row can stand for the
    ''' whole image.
    ''' </summary>
    Private Shared Function Bitmap(width As Integer, height As Integer, colorAt As Func(Of Integer, Color)) As Bitmap
        Dim image As New Bitmap(width, height, PixelFormat.Format32bppArgb)
        ' libgdiplus without a display gives a new bitmap 0 dpi, which SetResolution refuses.
        image.SetResolution(96, 96)
        For y = 0 To height - 1
            For x = 0 To width - 1
                image.SetPixel(x, y, colorAt(x))
            Next
        Next
        Return image
    End Function

    ''' <summary>
    ''' Locks only the top row as 1-bit indexed data and copies Stride bytes, which include padding
    ''' to a four-byte boundary. UnlockBits runs before returning so the bitmap stays usable.
    ''' </summary>
    Private Shared Function FirstRow(bitonal As Bitmap) As Byte()
        Dim data = bitonal.LockBits(New Rectangle(0, 0, bitonal.Width, 1), ImageLockMode.ReadOnly, PixelFormat.Format1bppIndexed)
        Dim row(data.Stride - 1) As Byte
        Marshal.Copy(data.Scan0, row, 0, row.Length)
        bitonal.UnlockBits(data)
        Return row
    End Function

    <Fact>
    Public Sub ImageTurnsBitonalAndTravelsAsBytesAndBase64()
        Dim image = Bitmap(10, 2, Function(x) If(x Mod 2 = 0, Color.White, Color.Black))
        Dim bitonal = image.ToBitonal()
        Assert.Equal(PixelFormat.Format1bppIndexed, bitonal.PixelFormat)
        Assert.Equal(New Size(10, 2), bitonal.Size)
        ' Ten alternating pixels pack most significant bit first as 1010101010, with a set bit
        ' meaning white. That gives &HAA for pixels 0 to 7 and &H80 for pixels 8 and 9, with the
        ' rest of the byte zero.
        Assert.Equal(New Byte() {&HAA, &H80}, FirstRow(bitonal).Take(2))

        Dim bytes = bitonal.AsArray()
        ' AsArray is expected to produce BMP file bytes, which begin with "BM".
        Assert.Equal("BM", System.Text.Encoding.ASCII.GetString(bytes, 0, 2))
        Dim converter As ITiffConverter = New BinaryTiffConverter(bytes)
        Assert.True(converter.HasValidFilesToConvert)
        Dim encoder As IImageEncoder = New ImageBase64Encoder()
        ' Converting and then encoding is expected to equal plain Base64 of the same bytes, so the
        ' image passes through unchanged.
        Dim base64 = encoder.Encode(converter.Convert())
        Assert.Equal(Convert.ToBase64String(bytes), base64)
        Dim restored = base64.AsArray().ToImage()
        Assert.Equal(New Size(10, 2), restored.Size)
        ' Pixel 8 is white and pixel 9 black in both rows, so reading row 1 after the round trip
        ' also checks the second row.
        Assert.Equal(Color.White.ToArgb(), restored.GetPixel(8, 1).ToArgb())
        Assert.Equal(Color.Black.ToArgb(), restored.GetPixel(9, 1).ToArgb())
    End Sub

    <Fact>
    Public Sub BitonalSetsAPixelOnlyAboveTheThreshold()
        ' Red, green and blue bytes are summed: 123 + 122 + 255 = 500 stays dark, 501 turns light,
        ' and so does yellow: 200 + 200 + 0 stays dark.
        Dim colors = {Color.FromArgb(123, 122, 255), Color.FromArgb(123, 123, 255), Color.FromArgb(200, 200, 0)}
        ' Only the middle colour sums above 500, so only pixel 1 is set: 0100 0000, which is &H40.
        Assert.Equal(&H40, FirstRow(Bitmap(3, 1, Function(x) colors(x)).ToBitonal())(0))
        ' The Friend copy in Imaging follows the same rule.
        Dim friendCopy = GetType(BinaryTiffConverter).Assembly.GetType("Utilities.Imaging.Extensions")
        ' The Friend module cannot be named from this assembly, so it is found by reflection. Its
        ' ToBitonal is invoked as a shared method with the bitmap as its one argument.
        Assert.Equal(&H40, FirstRow(CType(friendCopy.GetMethod("ToBitonal").Invoke(Nothing, {Bitmap(3, 1, Function(x) colors(x))}), Bitmap))(0))
    End Sub

    <Fact>
    Public Sub ScaleImageShrinksToFitAndKeepsTheAspect()
        ' 200×100 fitted into 100×100 scales by 0.5 to 100×50. 20×10 already fits and is not
        ' enlarged.
        Assert.Equal(New Size(100, 50), Bitmap(200, 100, Function(x) Color.Red).ScaleImage(100, 100).Size)
        Assert.Equal(New Size(20, 10), Bitmap(20, 10, Function(x) Color.Red).ScaleImage(100, 100).Size)
    End Sub

    <Fact>
    Public Sub ReleaseBitmapLockCopiesAndDisposesTheOriginal()
        Dim original = Bitmap(3, 2, Function(x) Color.Blue)
        Dim copy = original.ReleaseBitmapLock()
        Assert.Equal(Color.Blue.ToArgb(), copy.GetPixel(2, 1).ToArgb())
        ' The original is expected to be disposed, and reading Width of a disposed Bitmap throws
        ' ArgumentException.
        Assert.Throws(Of ArgumentException)(Function() original.Width)
    End Sub

End Class
