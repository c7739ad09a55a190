Namespace Global.BrateNo.Common.Core
    ''' <summary>
    ''' Payload of DatabaseSelectionChanged.
    ''' </summary>
    Public Class DatabaseConnectionInfo
    End Class
End Namespace
