Namespace OptionKeys
    Public Class FeeInputCodeKeys
        Inherits AKeys(Of FeeInputCodeKeys)

#Region "Properties"
        ''' <summary>
        ''' Returns the fixed bracketed token "[grantor]" on every read, with no backing field or
        ''' setter.
        ''' </summary>
        Public ReadOnly Property Grantor As String
            Get
                Return "[grantor]"
            End Get
        End Property

        ''' <summary>
        ''' Same as Grantor, but always returns the literal "[grantee]".
        ''' </summary>
        Public ReadOnly Property Grantee As String
            Get
                Return "[grantee]"
            End Get
        End Property
#End Region

    End Class
End Namespace
