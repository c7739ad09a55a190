Namespace Data
    ''' <summary>
    ''' Contract for reading and writing the Options table. Repository.Options creates the concrete
    ''' type by name, so a subclass needs a public parameterless constructor.
    ''' </summary>
    Public MustInherit Class AOptionsProvider
        Inherits ADataHelper



        Default Public MustOverride ReadOnly Property Value(key As String) As String

        ''' <summary>
        ''' Change the value for a setting in the Options table.
        ''' </summary>
        ''' <param name="newValue"></param>
        ''' <param name="optionKey"></param>
        ''' <remarks></remarks>
        Public MustOverride Sub ChangeOptionsValue(newValue As String, optionKey As String, auditUser As String)


        ''' <summary>
        ''' Change the value for a setting in the Options table.
        ''' </summary>
        ''' <param name="newValue"></param>
        ''' <param name="optionKey"></param>
        ''' <remarks></remarks>
        Public MustOverride Sub ChangeOptionsValue(newValue As String, optionKey As String, userId As Integer, auditUser As String)


        Public MustOverride Function GetValueFromOptions(Of T)(name As String) As T
        Public MustOverride Function GetValueFromOptions(keyName As String) As String
        ''' <summary>
        ''' The userId overloads read only that user's row for the key.
        ''' </summary>
        Public MustOverride Function GetValueFromOptions(userId As Integer, keyName As String) As String
        Public MustOverride Function GetValueFromOptions(Of T)(userId As Integer, name As String) As T
        ''' <summary>
        ''' Delete an Option by the Key provided.
        ''' </summary>
        ''' <param name="keyName"></param>
        ''' <remarks></remarks>
        Public MustOverride Sub DeleteOptionRow(keyName As String)
    End Class
End Namespace
