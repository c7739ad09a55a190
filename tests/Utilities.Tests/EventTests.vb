Imports System.Threading
Imports Utilities.Classes.Core
Imports Utilities.Events
Imports Xunit

Public Class EventTests

    <Fact>
    Public Sub AppEventsDeliversPublishedPayloadsUntilUnsubscribed()
        ' Reading BrateNoEventAggregator before Initialize is expected to throw
        ' InvalidOperationException. This holds only while no earlier test in the run has called
        ' AppEvents.Initialize. The second Initialize call must keep the aggregator it first
        ' created.
        Assert.Throws(Of InvalidOperationException)(Function() AppEvents.BrateNoEventAggregator)
        AppEvents.Initialize()
        Dim aggregator = AppEvents.BrateNoEventAggregator
        AppEvents.Initialize()
        Assert.Same(aggregator, AppEvents.BrateNoEventAggregator)

        ' GetEvent is expected to return one cached instance per event type, so a subscription
        ' made on stateChanged is seen through any later GetEvent call for the same type.
        Dim stateChanged = aggregator.GetEvent(Of MarriageStateChanged)()
        Assert.Same(stateChanged, aggregator.GetEvent(Of MarriageStateChanged)())
        Dim received As New List(Of Integer)
        ' Unsubscribe takes the token returned here. After it, Publish(6) reaches no handler, so
        ' only 5 is recorded.
        Dim token = stateChanged.Subscribe(Sub(value) received.Add(value))
        stateChanged.Publish(5)
        stateChanged.Unsubscribe(token)
        stateChanged.Publish(6)
        Assert.Equal({5}, received)
    End Sub

    ''' <summary>
    ''' Records every string passed to Record. This gives a subscription an instance method whose
    ''' target object the aggregator may hold weakly or strongly.
    ''' </summary>
    Private Class Recorder
        Public ReadOnly Received As New List(Of String)
        Public Sub Record(value As String)
            Received.Add(value)
        End Sub
    End Class

    ''' <summary>
    ''' Subscribes a new Recorder on another thread, so that no stack of this one holds it.
    ''' </summary>
    Private Shared Function SubscribeElsewhere(filterChanged As MarriagesGridColumnFilterChanged, keepAlive As Boolean,
                                               ByRef token As SubscriptionToken) As WeakReference
        Dim reference As WeakReference = Nothing
        Dim subscribed As SubscriptionToken = Nothing
        ' The Recorder is created and subscribed on a thread that is joined before collecting, so
        ' no local on this thread's stack roots it. The second collection after
        ' WaitForPendingFinalizers reclaims what finalizers released. reference and subscribed are
        ' written inside the lambda and read only after Join.
        Dim subscriber As New Thread(
            Sub()
                Dim recorder As New Recorder()
                subscribed = filterChanged.Subscribe(AddressOf recorder.Record, keepSubscriberReferenceAlive:=keepAlive)
                reference = New WeakReference(recorder)
            End Sub)
        subscriber.Start()
        subscriber.Join()
        GC.Collect()
        GC.WaitForPendingFinalizers()
        GC.Collect()
        token = subscribed
        Return reference
    End Function

    <Fact>
    Public Sub WeakSubscriberIsDroppedOnceCollectedAndStrongOneIsKept()
        Dim filterChanged = New EventAggregator().GetEvent(Of MarriagesGridColumnFilterChanged)()
        Dim token As SubscriptionToken = Nothing
        ' With keepAlive False the Recorder is held weakly, so after collection the weak reference
        ' is dead. Publishing afterwards checks that a collected subscriber is passed over without
        ' throwing.
        Assert.False(SubscribeElsewhere(filterChanged, False, token).IsAlive)
        filterChanged.Publish("collected")

        ' With keepAlive True the subscription roots the Recorder, so Target is still set after
        ' collection. token now belongs to this strong subscription.
        Dim recorder = DirectCast(SubscribeElsewhere(filterChanged, True, token).Target, Recorder)
        Assert.NotNull(recorder)
        filterChanged.Publish("kept")
        ' Unsubscribing by token stops delivery, so "gone" never arrives and only "kept" is
        ' recorded.
        filterChanged.Unsubscribe(token)
        filterChanged.Publish("gone")
        Assert.Equal({"kept"}, recorder.Received)

        ' A weak or strong subscription matches any delegate of the same method and target.
        Dim listener As New Recorder()
        ' Each AddressOf builds a new delegate instance, so Unsubscribe receives a different
        ' object from the one Subscribe stored. With nothing left subscribed, "after" reaches no
        ' one.
        For Each keepAlive In {False, True}
            filterChanged.Subscribe(AddressOf listener.Record, keepSubscriberReferenceAlive:=keepAlive)
            filterChanged.Unsubscribe(AddressOf listener.Record)
        Next
        filterChanged.Publish("after")
        Assert.Empty(listener.Received)
    End Sub

    <Fact>
    Public Sub FilterRunsBeforeDelivery()
        Dim progress = New EventAggregator().GetEvent(Of BookVaultExportProgressChanged)()
        Dim received As New List(Of Integer)
        ' The filter is checked for each published value before the handler runs. Of 1 to 4, only
        ' 2 and 4 give value Mod 2 = 0 and are delivered.
        progress.Subscribe(Sub(value) received.Add(value), filter:=Function(value) value Mod 2 = 0)
        For value = 1 To 4
            progress.Publish(value)
        Next
        Assert.Equal({2, 4}, received)
    End Sub

    ''' <summary>
    ''' Post only queues the callback instead of running it. The test therefore decides when
    ''' UI-thread deliveries run, and can see whether anything was posted at all.
    ''' </summary>
    Private Class QueueContext
        Inherits SynchronizationContext
        Public ReadOnly Posted As New Queue(Of Action)
        Public Overrides Sub Post(d As SendOrPostCallback, state As Object)
            Posted.Enqueue(Sub() d(state))
        End Sub
    End Class

    <Fact>
    Public Sub UIThreadSubscribersRunThroughTheContextTheEventWasGiven()
        Dim context As New QueueContext()
        Dim aggregator As New EventAggregator(context)
        Dim received As New List(Of Integer)

        ' PubSubEvent(Of Integer) is expected to receive the aggregator's context, so a UIThread
        ' delivery goes through QueueContext.Post. Nothing is received until the queued action is
        ' dequeued and invoked.
        Dim withContext = aggregator.GetEvent(Of PubSubEvent(Of Integer))()
        withContext.Subscribe(Sub(value) received.Add(value), ThreadOption.UIThread, True)
        withContext.Publish(1)
        Assert.Empty(received)
        context.Posted.Dequeue()()
        Assert.Equal({1}, received)

        ' The event classes have only a parameterless constructor, so they never get the context.
        Dim unlocked = aggregator.GetEvent(Of MarriageLicenseUnlocked)()
        unlocked.Subscribe(Sub(value) received.Add(value), ThreadOption.UIThread, True)
        unlocked.Publish(2)
        ' Without a context, the UIThread option delivers 2 before Publish returns, and nothing is
        ' queued.
        Assert.Equal({1, 2}, received)
        Assert.Empty(context.Posted)
    End Sub

    <Fact>
    Public Sub BackgroundSubscribersRunOnAnotherThread()
        Dim cancelled = New EventAggregator().GetEvent(Of SVQRemovalReportBackgroundWorkerCancelled)()
        Dim handlerThread = -1
        ' The handler stores its thread id before setting the event, so the id is read only after
        ' delivery. The ten-second wait turns a missing delivery into a failed assertion rather
        ' than a hang.
        Using delivered As New ManualResetEventSlim()
            cancelled.Subscribe(Sub(value)
                                    handlerThread = Thread.CurrentThread.ManagedThreadId
                                    delivered.Set()
                                End Sub, ThreadOption.BackgroundThread, True)
            cancelled.Publish(True)
            Assert.True(delivered.Wait(10000))
        End Using
        Assert.NotEqual(Thread.CurrentThread.ManagedThreadId, handlerThread)
    End Sub

    ''' <summary>
    ''' Has only a constructor taking an argument, so there is no parameterless constructor for
    ''' GetEvent to call.
    ''' </summary>
    Public Class EventWithoutUsableConstructor
        Inherits PubSubEvent(Of Integer)
        Public Sub New(code As Integer)
        End Sub
    End Class

    <Fact>
    Public Sub GetEventRefusesATypeItCannotConstruct()
        ' GetEvent is expected to throw InvalidOperationException for such a type rather than
        ' return an event.
        Assert.Throws(Of InvalidOperationException)(Function() New EventAggregator().GetEvent(Of EventWithoutUsableConstructor)())
    End Sub

End Class
