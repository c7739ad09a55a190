' Declares an aggregator event that carries a MarriageLicenseValidationEventArgs payload to
' subscribers.
Imports BrateNo.Common.Arguments
Imports Utilities.Classes.Core

Namespace Events

    Public Class MarriageLicenseValidationFormClosed
        Inherits PubSubEvent(Of MarriageLicenseValidationEventArgs)

    End Class

End Namespace
