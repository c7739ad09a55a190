Namespace Classes.Core

    ''' <summary>
    ''' Hands out one event instance per event type.
    ''' </summary>
    Public Interface IEventAggregator

        Function GetEvent(Of TEvent As EventBase)() As TEvent

    End Interface

End Namespace
