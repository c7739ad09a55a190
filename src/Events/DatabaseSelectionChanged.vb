' Declares an aggregator event that carries a DatabaseConnectionInfo payload to subscribers.
Imports BrateNo.Common.Core
Imports Utilities.Classes.Core

Namespace Events

    Public Class DatabaseSelectionChanged
        Inherits PubSubEvent(Of DatabaseConnectionInfo)

    End Class

End Namespace
