Namespace Extensions
Public Module NullableExtensions

    ''' <summary>
    ''' Checks if Nullable boolean is TRUE
    ''' </summary>
    ''' <param name="nullableBool">The nullable boolean.</param>
    <System.Runtime.CompilerServices.Extension>
    Public Function HasTrueValue(ByVal nullableBool As Boolean?) As Boolean

        If nullableBool.HasValue AndAlso nullableBool.Value Then Return True
        Return False

    End Function

    ''' <summary>
    ''' Checks if Nullable boolean is FALSE
    ''' </summary>
    ''' <param name="nullableBool">The nullable boolean.</param>
    <System.Runtime.CompilerServices.Extension>
    Public Function HasFalseValue(ByVal nullableBool As Boolean?) As Boolean

        ' Nothing gives False here.
        If nullableBool.HasValue AndAlso nullableBool.Value = False Then Return True
        Return False

    End Function

    ''' <summary>
    ''' Checks if Nullable boolean is FALSE OR NULL
    ''' </summary>
    ''' <param name="nullableBool">The nullable boolean.</param>
    <System.Runtime.CompilerServices.Extension>
    Public Function HasFalseOrNullValue(ByVal nullableBool As Boolean?) As Boolean

        ' This is always the opposite of HasTrueValue.
        If Not nullableBool.HasValue OrElse Not nullableBool.Value Then Return True
        Return False

    End Function

    ''' <summary>
    ''' If Nullable has a value, that value is returned.
    ''' If the Nullable is Nothing, the default zero value is returned
    ''' </summary>
    ''' <param name="nullable">The nullable integer.</param>
    <System.Runtime.CompilerServices.Extension>
    Public Function ToValue(ByVal nullable As Integer?) As Integer
        If nullable.HasValue Then
            Return nullable.Value
        Else
            Return 0
        End If
    End Function

End Module
End Namespace
