' Declares an aggregator event that carries a Boolean payload to subscribers.
Imports Utilities.Classes.Core

Namespace Events

    Public Class ReturnAndValidateReversalBackgroundWorkerCancelled
        Inherits PubSubEvent(Of Boolean)

    End Class

End Namespace
