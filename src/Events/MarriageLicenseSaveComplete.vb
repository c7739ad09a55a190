' Declares an aggregator event that carries MarriageLicenseValidationEventArgs to subscribers.
Imports BrateNo.Common.Arguments
Imports Utilities.Classes.Core

Namespace Events

    Public Class MarriageLicenseSaveComplete
        Inherits PubSubEvent(Of MarriageLicenseValidationEventArgs)

    End Class

End Namespace
