Imports Utilities.Extensions
Imports Xunit

Public Class ValidatingTests

    <Fact>
    Public Sub IsIntegerAcceptsOnlyWholeNumbersInRange()
        Assert.True("42".IsInteger())
        ' A sign and surrounding spaces are accepted. A decimal, 2147483648 (one past
        ' Integer.MaxValue), an empty string and Nothing are not.
        Assert.True(" -7 ".IsInteger())
        Assert.False("4.2".IsInteger())
        Assert.False("2147483648".IsInteger())
        Assert.False("".IsInteger())
        Assert.False(CStr(Nothing).IsInteger())
    End Sub

    <Fact>
    Public Sub HasValidSqlDateKeepsToSqlServersRange()
        ' The accepted range runs from 1753-01-01 to 9999-12-31 at 00:00:00 exactly. One second
        ' later on the last day is rejected, and so is a Nothing date.
        Assert.True(CType(New Date(1753, 1, 1), Date?).HasValidSqlDate())
        Assert.True(CType(New Date(9999, 12, 31), Date?).HasValidSqlDate())
        Assert.False(CType(New Date(1752, 12, 31), Date?).HasValidSqlDate())
        Assert.False(CType(New Date(9999, 12, 31, 0, 0, 1), Date?).HasValidSqlDate())
        Assert.False(CType(Nothing, Date?).HasValidSqlDate())
    End Sub

    <Fact>
    Public Sub BothNullableModulesReadTrueFalseAndNothingAlike()
        Dim values As Boolean?() = {True, False, Nothing}
        ' The full names tell apart the two modules of the same name. Nothing counts as neither
        ' true nor false but does count as false-or-null. ToValue gives 0 for Nothing.
        Assert.Equal({True, False, False}, values.Select(Function(v) Utilities.NullableExtensions.HasTrueValue(v)))
        Assert.Equal({True, False, False}, values.Select(Function(v) Utilities.Extensions.NullableExtensions.HasTrueValue(v)))
        Assert.Equal({False, True, False}, values.Select(Function(v) Utilities.NullableExtensions.HasFalseValue(v)))
        Assert.Equal({False, True, False}, values.Select(Function(v) Utilities.Extensions.NullableExtensions.HasFalseValue(v)))
        Assert.Equal({False, True, True}, values.Select(Function(v) Utilities.NullableExtensions.HasFalseOrNullValue(v)))
        Assert.Equal({False, True, True}, values.Select(Function(v) Utilities.Extensions.NullableExtensions.HasFalseOrNullValue(v)))
        Dim numbers As Integer?() = {5, Nothing}
        Assert.Equal({5, 0}, numbers.Select(Function(n) Utilities.NullableExtensions.ToValue(n)))
        Assert.Equal({5, 0}, numbers.Select(Function(n) Utilities.Extensions.NullableExtensions.ToValue(n)))
    End Sub

End Class
