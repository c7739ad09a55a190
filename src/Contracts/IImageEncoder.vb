Namespace Contracts
    ''' <summary>
    ''' Encode gives a string for an image held in a memory stream.
    ''' </summary>
    Public Interface IImageEncoder
        Function Encode(imageStream As IO.MemoryStream) As String
    End Interface
End Namespace
