Namespace Contracts
    ''' <summary>
    ''' Five read-only string properties: a resource path and four sub-paths. The example uses
    ''' ResourceKeys' DocuProResourcePath as an option key.
    ''' </summary>
    Public Interface IResourceKeys
        ReadOnly Property DocuProResourcePath As String
        ReadOnly Property eRecordingSubPath As String
        ReadOnly Property ImageSubPath As String
        ReadOnly Property LabelsSubPath As String
        ReadOnly Property ReceiptsSubPath As String
    End Interface
End Namespace
