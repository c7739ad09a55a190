Namespace Extensions
Public Module ValidatingExtensions

    ''' <summary>
    ''' Performs a parse check of an integer.
    ''' </summary>
    ''' <param name="value">The string to parse.</param>
    ''' <returns>True if parseable false if not.</returns>
    <System.Runtime.CompilerServices.Extension>
    Public Function IsInteger(value As String) As Boolean
        If String.IsNullOrEmpty(value) Then Return False
        Dim tempValue = 0
        ' Parses with the current culture and allows surrounding whitespace. Values outside the
        ' Integer range, such as "2147483648", give False.
        Return Integer.TryParse(value, tempValue)
    End Function

    ''' <summary>
    ''' Performs a check for a valid Date for a Nullable(Of Date)
    ''' Must be between 9999-12-31 and 1753-01-01 inclusive. Based
    ''' on the date ranges valid in sql server 2005 and greater.
    ''' </summary>
    ''' <param name="dateValue">A nullable date to check.</param>
    ''' <returns>True if the date is considered valid with sql server.</returns>
    <System.Runtime.CompilerServices.Extension>
    Public Function HasValidSqlDate(ByVal dateValue As Date?) As Boolean
        ' Nothing is never a valid date.
        If dateValue Is Nothing OrElse Not dateValue.HasValue Then Return False

        ' The upper bound is midnight at the start of 9999-12-31. Any later time on that day
        ' compares greater and fails.
        Return dateValue.Value >= New Date(1753, 1, 1) AndAlso dateValue.Value <= New Date(9999, 12, 31)
    End Function

End Module
End Namespace
