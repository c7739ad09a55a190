' Adds a string value to an exception's Data dictionary, choosing a different key when the
' requested one is already taken.
Imports System.Runtime.CompilerServices

Namespace Extensions

    Public Module ExceptionExtensions

        <Extension()>
        Public Sub AddData(ByRef exception As Exception, ByVal dataKey As String, ByVal dataValue As String)

            If Not exception.Data.Contains(dataKey) Then
                exception.Data.Add(dataKey, dataValue)
            Else
                Dim tempDataKey As String = dataKey
                ' For each index from 0 through the entry count where dataKey plus that index is
                ' absent, the index is appended to the working key. If the final key still exists,
                ' the code throws an InvalidOperationException that wraps the original.
                For i As Integer = 0 To exception.Data.Count
                    If Not exception.Data.Contains(dataKey + i.ToString) Then
                        tempDataKey = tempDataKey + i.ToString
                    End If
                Next
                If Not exception.Data.Contains(tempDataKey) Then
                    exception.Data.Add(tempDataKey, dataValue)
                Else
                    Throw New InvalidOperationException($"The data key of {tempDataKey}, value: {dataValue} is already contained in the exception.", exception)
                End If
            End If

        End Sub

    End Module

End Namespace
