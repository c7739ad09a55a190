' Holds one event aggregator for the whole process. The first Initialize call creates it with the
' given UI context, and later calls are ignored. Reading the property before any Initialize throws
' InvalidOperationException.
Imports System.Threading

Namespace Classes.Core

    Public Module AppEvents

        Private _ea As IEventAggregator

        Public ReadOnly Property BrateNoEventAggregator As IEventAggregator
            Get
                If _ea Is Nothing Then
                    Throw New InvalidOperationException(
                "EventAggregator not initialized. Call AppEvents.Initialize(...) on the UI thread at startup.")
                End If
                Return _ea
            End Get
        End Property

        Public Sub Initialize(Optional uiContext As SynchronizationContext = Nothing)
            If _ea IsNot Nothing Then Exit Sub
            _ea = New EventAggregator(uiContext)
        End Sub

    End Module

End Namespace
