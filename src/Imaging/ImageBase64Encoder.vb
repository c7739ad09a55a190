' Encodes the whole content of a memory stream as Base64 text, whatever the stream's current
' position.
Imports Utilities.Contracts

Namespace Imaging
Public Class ImageBase64Encoder : Implements IImageEncoder
    Public Function Encode(imageStream As IO.MemoryStream) As String Implements IImageEncoder.Encode
        Try
            Return Convert.ToBase64String(imageStream.ToArray())
        Catch ex As Exception
            Throw
        End Try
    End Function
End Class
End Namespace
