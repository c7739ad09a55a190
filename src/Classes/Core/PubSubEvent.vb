' Keeps the subscription list for one event type and delivers payloads to it. Subscribe wraps the
' handler in a weak subscription unless asked to keep it alive, and returns a token for later
' removal; a handler can also be removed by its delegate. Publish drops subscriptions whose target
' is gone, copies the list under the lock and invokes each entry outside it.
Imports System.Threading

Namespace Classes.Core

    Public Class PubSubEvent(Of TPayload)
        Inherits EventBase

        Private ReadOnly _uiContext As SynchronizationContext
        Private ReadOnly _gate As New Object()
        Private ReadOnly _subscriptions As New List(Of ISubscription(Of TPayload))

        Public Sub New(Optional uiContext As SynchronizationContext = Nothing)
            _uiContext = uiContext
        End Sub

        Public Function Subscribe(
                action As Action(Of TPayload),
                Optional threadOption As ThreadOption = ThreadOption.PublisherThread,
                Optional keepSubscriberReferenceAlive As Boolean = False,
                Optional filter As Predicate(Of TPayload) = Nothing) As SubscriptionToken

            If action Is Nothing Then Throw New ArgumentNullException(NameOf(action))

            Dim token = New SubscriptionToken()

            Dim subscription As ISubscription(Of TPayload)
            ' Weak is the default, so a subscriber referenced only by this event can be collected
            ' and then silently stops receiving payloads.
            If keepSubscriberReferenceAlive Then
                subscription = New StrongSubscription(Of TPayload)(token, action, filter, threadOption, _uiContext)
            Else
                subscription = New WeakSubscription(Of TPayload)(token, action, filter, threadOption, _uiContext)
            End If

            SyncLock _gate
                _subscriptions.Add(subscription)
            End SyncLock

            Return token

        End Function

        Public Sub Unsubscribe(token As SubscriptionToken)

            If token Is Nothing Then Exit Sub

            SyncLock _gate
                ' Matching is by token Id, so an unknown token removes nothing.
                _subscriptions.RemoveAll(Function(s) s.Token.Id = token.Id)
            End SyncLock

        End Sub

        ''' <summary>
        ''' A strong or weak subscription matches when both method and target are the same.
        ''' </summary>
        Public Sub Unsubscribe(action As Action(Of TPayload))

            If action Is Nothing Then Exit Sub

            SyncLock _gate
                _subscriptions.RemoveAll(Function(s) s.Matches(action))
            End SyncLock

        End Sub

        Public Sub Publish(payload As TPayload)

            Dim snapshot As List(Of ISubscription(Of TPayload))

            SyncLock _gate
                ' Dead weak entries are purged only here, at publish time.
                _subscriptions.RemoveAll(Function(s) Not s.IsAlive)
                snapshot = _subscriptions.ToList()
            End SyncLock

            ' Handlers run outside the lock, so they can subscribe or unsubscribe without
            ' deadlock. An entry removed during this loop still receives this payload, and an
            ' exception from an inline handler ends the loop and leaves Publish.
            For Each subscription In snapshot
                subscription.Invoke(payload)
            Next

        End Sub

    End Class

End Namespace
