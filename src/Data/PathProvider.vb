' Reads and writes the resource-root option, stamping each write with the audit user given at
' construction.
Namespace Data
    Public Class PathProvider
        Inherits APathProvider

        Private _auditUser As String

        Public Sub New(ByVal auditUser As String)
            Me._auditUser = auditUser
        End Sub

        Public Overrides Property DocurProResourcePath() As String
            Get
                ' The getter trims trailing backslashes, but the setter stores the value untrimmed
                ' and updates every row that has this key.
                Return Repository.Options.GetValueFromOptions(Utilities.OptionKeys.AKeys(Of OptionKeys.ResourceKeys).Instance.DocuProResourcePath).TrimEnd("\"c)
            End Get
            Set(value As String)
                Repository.Options.ChangeOptionsValue(value, Utilities.OptionKeys.AKeys(Of OptionKeys.ResourceKeys).Instance.DocuProResourcePath, _auditUser)
            End Set
        End Property
    End Class
End Namespace
