Namespace Global.BrateNo.Common.Arguments
    ''' <summary>
    ''' Payload of MarriageLicenseSaveComplete and MarriageLicenseValidationFormClosed.
    ''' </summary>
    Public Class MarriageLicenseValidationEventArgs
        Inherits EventArgs
    End Class
End Namespace
