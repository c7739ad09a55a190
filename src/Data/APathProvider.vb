' Base path provider whose indexer appends a subfolder to the stored resource root.
Namespace Data
    Public MustInherit Class APathProvider
        Public MustOverride Property DocurProResourcePath() As String

        Default Public ReadOnly Property SubPath(subPathFolder As String) As String
            Get
                ' Trailing backslashes are trimmed, then "/" joins the parts: "C:\Res\" and "img"
                ' give "C:\Res/img".
                Dim rootPath = Repository.Options.GetValueFromOptions(Utilities.OptionKeys.AKeys(Of OptionKeys.ResourceKeys).Instance.DocuProResourcePath).TrimEnd("\"c)
                Return String.Format("{0}/{1}", rootPath, subPathFolder)
            End Get

        End Property
    End Class
End Namespace
