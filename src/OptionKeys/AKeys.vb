' Holds one shared T per type argument, built on first read through its parameterless constructor;
' setting Nothing makes the next read build a new one.
Namespace OptionKeys
Public MustInherit Class AKeys(Of T)
#Region " Members "
    Protected Shared _instance As T = Nothing
#End Region

#Region " Properties "
    Public Shared Property Instance() As T
        Get
            If _instance Is Nothing Then
                _instance = Activator.CreateInstance(Of T)()
            End If
            Return AKeys(Of T)._instance
        End Get
        Set(ByVal Value As T)
            AKeys(Of T)._instance = Value
        End Set
    End Property
#End Region
End Class
End Namespace
