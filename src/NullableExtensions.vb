''' <summary>
''' Collapses nullable values to plain ones. The Boolean? checks return True only when a value is
''' present and matches, except HasFalseOrNullValue, which also accepts Nothing and short-circuits
''' before reading Value. ToValue turns a missing Integer into 0.
''' </summary>
Public Module NullableExtensions
    <Runtime.CompilerServices.Extension> _
    Public Function HasTrueValue([nullableBool] As Boolean?) As Boolean
        Return nullableBool.HasValue AndAlso nullableBool.Value = True
    End Function

    <Runtime.CompilerServices.Extension> _
    Public Function HasFalseValue([nullableBool] As Boolean?) As Boolean
        Return nullableBool.HasValue AndAlso nullableBool.Value = False
    End Function

    <Runtime.CompilerServices.Extension> _
    Public Function HasFalseOrNullValue(ByVal [nullableBool] As Boolean?) As Boolean
        Return nullableBool.HasValue = False OrElse nullableBool.Value = False
    End Function

    <Runtime.CompilerServices.Extension> _
    Public Function ToValue(ByVal [nullable] As Integer?) As Integer
        If [nullable].HasValue Then
            Return [nullable].Value
        Else
            Return 0
        End If
    End Function
End Module
