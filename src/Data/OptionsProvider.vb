' Reads, changes and deletes rows of an Options table through the ADataHelper query methods,
' matched by OptionKey and optionally by UserID. Each lookup returns the OptionValue of the first
' matching row as a string, and the generic overloads fetch that string and then cast it to T
' through ConvertedValue. Writes only update existing rows, stamping LastModifiedBy and
' LastModifiedAt.
Imports System.Data

Namespace Data
    Friend Class OptionsProvider
        Inherits AOptionsProvider


        ''' <summary>
        ''' Holds no state and takes no arguments, which lets Repository create it through
        ''' Activator.
        ''' </summary>
        Public Sub New()

        End Sub
        ''' <summary>
        ''' Get a value from the Options table.
        ''' </summary>
        ''' <param name="key"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Default Public Overrides ReadOnly Property Value(key As String) As String
            Get
                ' The indexer is a shortcut for the key-only lookup, so options("Theme") equals
                ' GetValueFromOptions("Theme").
                Return GetValueFromOptions(key)
            End Get
        End Property

        ''' <summary>
        ''' Convert the Value Retrieved from the Table.
        ''' </summary>
        ''' <typeparam name="T"></typeparam>
        ''' <param name="name"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overrides Function GetValueFromOptions(Of T)(name As String) As T
            ' A missing key returns Nothing here, and ConvertedValue turns that into T's default.
            Dim value = GetValueFromOptions(name)
            Return ConvertedValue(Of T)(value)
        End Function

        Public Overrides Function GetValueFromOptions(Of T)(userId As Integer, name As String) As T
            Dim value As String = GetValueFromOptions(userId, name)
            Return ConvertedValue(Of T)(value)
        End Function
        ''' <summary>
        ''' Get the Value from the Options table.
        ''' </summary>
        ''' <param name="userId"></param>
        ''' <param name="keyName"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overrides Function GetValueFromOptions(userId As Integer, keyName As String) As String
            ' Both the key and the user must match. There is no fallback to the key-only lookup,
            ' so a user with no row of their own gets Nothing.
            Dim parameter = New Parameter("@KeyName", DbType.String, keyName)
            Dim parameters = New List(Of IDbDataParameter)()
            parameters.Add(parameter)
            parameter = New Parameter("@UserID", DbType.Int32, userId)
            parameters.Add(parameter)

            Return GetSingleItemQuery(Of String)("SELECT OptionValue From Options WHERE OptionKey = @KeyName AND UserID = @UserID", parameters)
        End Function
        ''' <summary>
        ''' Get an Options value from the platform Options Table.
        ''' </summary>
        ''' <param name="keyName"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overrides Function GetValueFromOptions(keyName As String) As String
            Dim parameter As IDbDataParameter = New Parameter("@KeyName", DbType.String, keyName)
            ' Filters on the key alone. If several rows share the key, for example one per user,
            ' the query has no ORDER BY, so whichever row the server returns first is used.
            Return GetSingleItemQuery(Of String)("SELECT OptionValue From Options WHERE OptionKey = @KeyName", parameter)
        End Function
        ''' <summary>
        ''' Delete an Option by the Key Provided.
        ''' </summary>
        ''' <param name="keyName"></param>
        ''' <remarks></remarks>
        Public Overrides Sub DeleteOptionRow(keyName As String)
            Dim basicParams = New List(Of IDbDataParameter)
            basicParams.Add(New Parameter("@OptionKey", DbType.String, keyName))
            ' Removes every row with this key, including all per-user rows.
            Delete("DELETE FROM Options WHERE OptionKey = @OptionKey", basicParams)
        End Sub
        ''' <summary>
        ''' Changes the value of the Option in the table.
        ''' </summary>
        ''' <param name="newValue"></param>
        ''' <param name="optionKey"></param>
        ''' <remarks></remarks>
        Public Overrides Sub ChangeOptionsValue(newValue As String, optionKey As String, userId As Integer, auditUser As String)
            Dim parameter = New Parameter("@OptionValue", DbType.String, newValue)
            Dim parameters = New List(Of IDbDataParameter)()
            parameters.Add(parameter)
            parameter = New Parameter("@OptionKey", DbType.String, optionKey)
            parameters.Add(parameter)
            parameter = New Parameter("@UserID", DbType.Int32, userId)
            parameters.Add(parameter)
            parameter = New Parameter("@LastModifiedBy", DbType.String, auditUser)
            parameters.Add(parameter)
            ' DateTime.Now is the local time of the machine running this code, not the database
            ' server's clock.
            parameter = New Parameter("@LastModifiedAt", DbType.DateTime, DateTime.Now)
            parameters.Add(parameter)
            ' This is an UPDATE only: if no row matches both key and user, no row is inserted and
            ' no error is raised.
            Update("UPDATE Options Set OptionValue = @OptionValue, LastModifiedBy = @LastModifiedBy, LastModifiedAt = @LastModifiedAt WHERE OptionKey = @OptionKey AND UserID = @UserID", parameters)
        End Sub

        Public Overrides Sub ChangeOptionsValue(newValue As String, optionKey As String, auditUser As String)
            Dim parameters = New List(Of IDbDataParameter)()
            Dim parameter = New Parameter("@OptionValue", DbType.String, newValue)
            parameters.Add(parameter)
            parameter = New Parameter("@OptionKey", DbType.String, optionKey)
            parameters.Add(parameter)
            parameter = New Parameter("@LastModifiedBy", DbType.String, auditUser)
            parameters.Add(parameter)
            parameter = New Parameter("@LastModifiedAt", DbType.DateTime, DateTime.Now)
            parameters.Add(parameter)
            ' Without a UserID filter, this changes every row that shares the key, including
            ' per-user rows.
            Update("UPDATE Options Set OptionValue = @OptionValue, LastModifiedBy = @LastModifiedBy, LastModifiedAt = @LastModifiedAt WHERE OptionKey = @OptionKey", parameters)

        End Sub


        ''' <summary>
        ''' Any conversion failure is swallowed and gives T's default. A value that cannot convert
        ''' and a missing key therefore both return Nothing, which is 0 for Integer.
        ''' </summary>
        Private Function ConvertedValue(Of T)(value As String) As T
            Dim result As T
            Dim item As Object = value

            If item IsNot Nothing Then


                Try
                    result = CType(item, T)

                Catch ex As Exception

                    result = Nothing
                End Try
            Else
                result = Nothing
            End If
            Return result
        End Function

    End Class
End Namespace
