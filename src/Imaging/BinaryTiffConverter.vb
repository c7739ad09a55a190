' Hands back the image bytes given at construction as the converter's output, unchanged; each
' Convert call opens a fresh stream over the same array.
Imports Utilities.Contracts

Namespace Imaging
Public Class BinaryTiffConverter : Implements ITiffConverter

    Private _imageData As Byte()

    Public Sub New(embeddedImage As Byte())
        _imageData = embeddedImage
    End Sub
    Public Function Convert() As IO.MemoryStream Implements ITiffConverter.Convert
        Return New IO.MemoryStream(_imageData)
    End Function

    Public ReadOnly Property HasValidFilesToConvert As Boolean Implements ITiffConverter.HasValidFilesToConvert
        Get
            ' No files are checked.
            Return True
        End Get
    End Property
End Class
End Namespace
