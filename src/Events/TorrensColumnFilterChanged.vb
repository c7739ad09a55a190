' Declares an aggregator event that carries a String payload to subscribers.
Imports Utilities.Classes.Core

Namespace Events

    Public Class TorrensColumnFilterChanged
        Inherits PubSubEvent(Of String)

    End Class

End Namespace
