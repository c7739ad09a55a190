Namespace OptionKeys
    ''' <summary>
    ''' Key names of the options that the formatting extensions read.
    ''' </summary>
    Public Class FormattingKeys
        Inherits AKeys(Of FormattingKeys)

#Region "Properties"
        Public ReadOnly Property UseLongTimeFormat As String
            Get
                Return "use_long_time_format"
            End Get
        End Property
#End Region

    End Class
End Namespace
