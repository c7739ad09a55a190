Namespace Contracts
    ''' <summary>
    ''' Convert returns a MemoryStream, the same type IImageEncoder.Encode takes.
    ''' </summary>
    Public Interface ITiffConverter
        Function Convert() As IO.MemoryStream
        ReadOnly Property HasValidFilesToConvert As Boolean
    End Interface
End Namespace
