' Implements the event aggregator and the subscription records that PubSubEvent stores.
' EventAggregator hands out one event object per event type, building it by reflection on first
' request. Each subscription keeps a token, an optional filter, a thread option and a UI context.
' Invoke resolves the handler, applies the filter, then runs the handler inline, on the thread
' pool or posted to the UI context. Weak subscriptions stop firing once their target is collected.
Imports System.Threading

Namespace Classes.Core

    ''' <summary>
    ''' Strong and weak subscriptions share this base. Subclasses only decide how the handler is
    ''' obtained, whether it is still alive and how it is matched for removal; filtering and thread
    ''' dispatch live here.
    ''' </summary>
    Friend MustInherit Class SubscriptionBase(Of T)
        Implements ISubscription(Of T)

        Private ReadOnly _token As SubscriptionToken
        Private ReadOnly _filter As Predicate(Of T)
        Private ReadOnly _threadOption As ThreadOption
        Private ReadOnly _uiContext As SynchronizationContext

        Protected MustOverride Function TryGetAction() As Action(Of T)
        Public MustOverride Function Matches(action As Action(Of T)) As Boolean Implements ISubscription(Of T).Matches

        Protected Sub New(token As SubscriptionToken, filter As Predicate(Of T), threadOption As ThreadOption, uiContext As SynchronizationContext)
            _token = token
            _filter = filter
            _threadOption = threadOption
            _uiContext = uiContext
        End Sub

        Public MustOverride ReadOnly Property IsAlive As Boolean Implements ISubscription(Of T).IsAlive

        Public ReadOnly Property Token As SubscriptionToken Implements ISubscription(Of T).Token
            Get
                Return _token
            End Get
        End Property

        ''' <summary>
        ''' The handler is resolved first, so a weak subscription whose target is gone returns
        ''' before the filter is evaluated.
        ''' </summary>
        Public Sub Invoke(payload As T) Implements ISubscription(Of T).Invoke

            Dim action = TryGetAction()
            If action Is Nothing Then
                Exit Sub
            End If

            ' The filter runs on the publishing thread before any dispatch, so a rejected payload
            ' never reaches the thread pool or the UI queue.
            If _filter IsNot Nothing AndAlso Not _filter(payload) Then
                Exit Sub
            End If

            Select Case _threadOption
                Case ThreadOption.PublisherThread
                    action(payload)

                Case ThreadOption.BackgroundThread
                    ' Invoke returns at once, and any exception from the queued handler is not
                    ' returned to Publish.
                    ThreadPool.QueueUserWorkItem(Sub() action(payload))

                Case ThreadOption.UIThread
                    If _uiContext IsNot Nothing Then
                        ' Post is asynchronous, so the handler may run after Publish has returned.
                        _uiContext.Post(Sub() action(payload), Nothing)
                    Else
                        ' fallback if no UI context provided
                        action(payload)
                    End If

                Case Else
                    action(payload)

            End Select

        End Sub

    End Class

    ''' <summary>
    ''' Holds the delegate itself, which keeps its target reachable while the subscription stays in
    ''' the list.
    ''' </summary>
    Friend NotInheritable Class StrongSubscription(Of T)
        Inherits SubscriptionBase(Of T)

        Private ReadOnly _action As Action(Of T)

        Public Sub New(token As SubscriptionToken, action As Action(Of T), filter As Predicate(Of T), threadOption As ThreadOption, uiContext As SynchronizationContext)
            MyBase.New(token, filter, threadOption, uiContext)
            _action = action
        End Sub

        Public Overrides ReadOnly Property IsAlive As Boolean
            Get
                ' Strong reference — always considered alive (must explicitly unsubscribe)
                Return True
            End Get
        End Property

        Protected Overrides Function TryGetAction() As Action(Of T)
            Return _action
        End Function

        Public Overrides Function Matches(action As Action(Of T)) As Boolean
            ' Delegate equality compares target and method, so removal by delegate needs the same
            ' method on the same object.
            Return _action.Equals(action)
        End Function

    End Class

    ''' <summary>
    ''' Keeps only the handler's method and a weak reference to its target, so subscribing does not
    ''' keep the subscriber from being collected.
    ''' </summary>
    Friend NotInheritable Class WeakSubscription(Of T)
        Inherits SubscriptionBase(Of T)

        Private ReadOnly _targetRef As WeakReference
        Private ReadOnly _method As System.Reflection.MethodInfo

        Public Sub New(token As SubscriptionToken, action As Action(Of T), filter As Predicate(Of T), threadOption As ThreadOption, uiContext As SynchronizationContext)

            MyBase.New(token, filter, threadOption, uiContext)

            _method = action.Method

            ' Shared (static) lambdas have no target
            If action.Target IsNot Nothing Then
                _targetRef = New WeakReference(action.Target)
            End If

        End Sub

        Public Overrides ReadOnly Property IsAlive As Boolean
            Get

                ' Static method: always alive
                If _targetRef Is Nothing Then Return True

                ' Even when this returns True, the target can be collected before TryGetAction
                ' runs, which is why that method also handles Nothing.
                Return _targetRef.IsAlive AndAlso _targetRef.Target IsNot Nothing

            End Get
        End Property

        Protected Overrides Function TryGetAction() As Action(Of T)

            ' Static method
            If _targetRef Is Nothing Then
                ' A fresh delegate is built on every Invoke; with no target the method is bound
                ' without an instance.
                Return CType([Delegate].CreateDelegate(GetType(Action(Of T)), Nothing, _method), Action(Of T))
            End If

            ' The local holds a strong reference, so the target cannot vanish while the delegate
            ' is being created.
            Dim targetLocal = _targetRef.Target
            If targetLocal Is Nothing Then Return Nothing

            Return CType([Delegate].CreateDelegate(GetType(Action(Of T)), targetLocal, _method), Action(Of T))

        End Function

        Public Overrides Function Matches(action As Action(Of T)) As Boolean

            If action Is Nothing Then Return False
            ' The same MethodInfo object is required before the targets are compared.
            If Not ReferenceEquals(action.Method, _method) Then Return False

            ' Static
            If _targetRef Is Nothing Then Return action.Target Is Nothing

            ' After collection Target is Nothing, so instance delegates no longer match here;
            ' Publish removes such entries through IsAlive instead.
            Return Object.ReferenceEquals(_targetRef.Target, action.Target)
        End Function

    End Class

    ''' <summary>
    ''' Repeated GetEvent calls for one type return the same instance, so every publisher and
    ''' subscriber of that type shares one subscription list.
    ''' </summary>
    Public Class EventAggregator
        Implements IEventAggregator

        Private ReadOnly _uiContext As SynchronizationContext
        Private ReadOnly _gate As New Object()
        Private ReadOnly _events As New Dictionary(Of Type, EventBase)()

        Public Sub New(Optional uiContext As SynchronizationContext = Nothing)
            _uiContext = uiContext
        End Sub

        Public Function GetEvent(Of TEvent As EventBase)() As TEvent _
                Implements IEventAggregator.GetEvent

            Dim eventType = GetType(TEvent)

            ' Lookup and insert share one lock, so two threads asking for a new type at the same
            ' moment still get a single instance.
            SyncLock _gate
                Dim eventInstance As EventBase = Nothing

                If _events.TryGetValue(eventType, eventInstance) Then
                    Return DirectCast(eventInstance, TEvent)
                End If

                Dim newEvent As TEvent = CreateEventInstance(Of TEvent)(_uiContext)
                _events(eventType) = newEvent

                Return newEvent
            End SyncLock

        End Function

        ''' <summary>
        ''' Only public constructors are found. A class that declares none of its own has just the
        ''' implicit parameterless one, so it is built through the fallback without the UI context.
        ''' </summary>
        Private Shared Function CreateEventInstance(Of TEvent As EventBase)(uiContext As SynchronizationContext) As TEvent

            Dim eventType = GetType(TEvent)

            ' Prefer ctor(SynchronizationContext) if it exists
            Dim ctorWithCtx = eventType.GetConstructor(New Type() {GetType(SynchronizationContext)})
            If ctorWithCtx IsNot Nothing Then
                Return DirectCast(ctorWithCtx.Invoke(New Object() {uiContext}), TEvent)
            End If

            ' Fallback: parameterless ctor
            Dim ctorEmpty = eventType.GetConstructor(Type.EmptyTypes)
            If ctorEmpty IsNot Nothing Then
                Return DirectCast(ctorEmpty.Invoke(Nothing), TEvent)
            End If

            Throw New InvalidOperationException(
            $"Event type {eventType.FullName} must have either a parameterless constructor or a constructor that takes SynchronizationContext.")
        End Function

    End Class

End Namespace
