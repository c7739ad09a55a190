' Declares an aggregator event that carries an Integer payload to subscribers.
Imports Utilities.Classes.Core

Namespace Events

    Public Class SVQDocumentRecycled
        Inherits PubSubEvent(Of Integer)

    End Class

End Namespace
