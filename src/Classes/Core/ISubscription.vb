Namespace Classes.Core

    ''' <summary>
    ''' One subscriber of a PubSubEvent, found again by its token or its handler.
    ''' </summary>
    Public Interface ISubscription(Of T)

        ReadOnly Property Token As SubscriptionToken

        ReadOnly Property IsAlive As Boolean

        Sub Invoke(payload As T)

        Function Matches(action As Action(Of T)) As Boolean

    End Interface

End Namespace
