' Renders a formatted measurement item into point collections, either on a background task through
' BeginRender or on the calling thread through Render. Every run gets a fresh Guid and its own
' state object in _cancelTokens, and starting a run first aborts all registered runs so that only
' the newest one publishes. A run goes through a preview phase and a final phase, each gated by
' the item's format flags. State and result events are posted to the scheduler from
' UIDispatcherLocator, and each posting re-checks IsCanceled so that a run aborted in between
' stays silent. The latest result not canceled is kept in _lastResult.
Imports System.ComponentModel

Imports Obdedex.LogWrapper
Imports System.Windows
Imports System.Threading
Imports System.Collections.Concurrent
Imports System.Threading.Tasks
Imports Obdedex.MeasurementFramework.Formats
Imports Obdedex.MeasurementFramework.Measurement
Namespace Obdedex.MeasurementFramework.Obdedex.MeasurementFramework.Formats



    ''' <summary>
    ''' Carries the run id with the points so listeners can tell which run a result belongs to.
    ''' </summary>
    Friend Class RenderManagerResultEventArgs
        Inherits EventArgs
        Private ReadOnly _renderId As Guid
        Private ReadOnly _result As ListOfPointsCollection

        Public ReadOnly Property CurrentResult As ListOfPointsCollection
            Get
                Return Me._result
            End Get
        End Property

        Public ReadOnly Property RenderingId As Guid
            Get
                Return Me._renderId
            End Get
        End Property

        Public Sub New(renderId As Guid, result As ListOfPointsCollection)
            Me._renderId = renderId
            Me._result = result
        End Sub
    End Class

    Public Class RenderManager
        Friend Event RenderingStateChanged As EventHandler(Of RenderManagerEventArgs)
        Friend Event RenderingResultUpdated As EventHandler(Of RenderManagerResultEventArgs)
        Private Shared ReadOnly Log As New Logger("Obdedex.MeasurementFramework.Formats.RenderManager")
        ''' <summary>
        ''' Maps each run id to its state; entries are added per run and removed only by
        ''' AbortRenderTasks, so a finished run stays listed until the next abort.
        ''' </summary>
        Private ReadOnly _cancelTokens As New ConcurrentDictionary(Of Guid, CancellationToken)
        Private ReadOnly _item As FormattedMeasurementItemForGraphRepresentation
        Private _lastResult As ListOfPointsCollection

        ''' <summary>
        ''' Private per-run state; its name hides System.Threading.CancellationToken inside this
        ''' class, which is why the framework type is written out in full below.
        ''' </summary>
        Private Class CancellationToken
            Public Property IsCanceled As Boolean
            Public Property RenderLoopId As Guid
            Public Property RenderingTask As Task
            Public Property SignalCancellation As Boolean
        End Class

        Public Sub New(item As FormattedMeasurementItemForGraphRepresentation)
            If (item Is Nothing) Then Throw New ArgumentNullException(NameOf(item))
            Me._item = item
        End Sub

        Public Sub BeginRender()

            AbortRenderTasks()
            Dim state = GetOrCreateCancelToken(Guid.NewGuid)
            ' The task is created unstarted so that RenderingTask is set before the body runs,
            ' letting AbortRenderTasks see it at once.
            Dim taskToStart As New Task(
                    Sub()

                        Log.Debug($"Rendering started for id {state.RenderLoopId}.")
                        Me.DoRender(state)
                    End Sub)
            state.RenderingTask = taskToStart

            taskToStart.Start()

        End Sub

        Public Function Render() As ListOfPointsCollection
            AbortRenderTasks()
            Dim state = GetOrCreateCancelToken(Guid.NewGuid)
            Log.Info($"Synchronous Rendering will be started for id {state.RenderLoopId}.")
            DoRender(state)
            ' Returns whatever SetResult stored last; if this run threw or neither format flag is
            ' set, that is a value stored by an earlier run, or Nothing.
            Return _lastResult
        End Function

        Public Sub AbortRenderTasks()
            Dim cancellationSignaled As New List(Of Guid)
            ' Each registered run is flagged, then listeners get a canceled state and an empty
            ' result for its id, raised directly on the calling thread. The ids are collected and
            ' removed after the loop.
            For Each taskKeyValue As KeyValuePair(Of Guid, CancellationToken) In _cancelTokens

                SetCancellationSignaled(taskKeyValue)
                cancellationSignaled.Add(taskKeyValue.Value.RenderLoopId)

                RaiseEvent RenderingStateChanged(Me,
                                                 New RenderManagerEventArgs(taskKeyValue.Value.RenderLoopId) With {
                                                        .WasCanceled = True})
                RaiseEvent RenderingResultUpdated(Me,
                                                  New RenderManagerResultEventArgs(
                                                        taskKeyValue.Value.RenderLoopId,
                                                        New ListOfPointsCollection))

            Next

            RemoveCanceledTasks(cancellationSignaled)

        End Sub

        Private Shared Sub SetCancellationSignaled(ByVal taskKeyValue As KeyValuePair(Of Guid, CancellationToken))
            Dim renderingTask As Task = taskKeyValue.Value.RenderingTask
            If (renderingTask IsNot Nothing) Then
                ' Only a run whose task is still running is flagged; the task reference is dropped
                ' either way.
                If (Not renderingTask.IsCompleted AndAlso Not renderingTask.IsFaulted) Then
                    taskKeyValue.Value.IsCanceled = True
                    Log.Debug($"Render task cancellation signaled. #{taskKeyValue.Value.RenderLoopId}")
                End If
                taskKeyValue.Value.RenderingTask = Nothing
            End If
        End Sub

        Private Sub RemoveCanceledTasks(ByVal cancellationSignaled As IEnumerable(Of Guid))
            For Each taskKey As Guid In cancellationSignaled
                Dim token As CancellationToken = Nothing
                Me._cancelTokens.TryRemove(taskKey, token)
            Next
        End Sub

        Private Function GetOrCreateCancelToken(renderId As Guid) As CancellationToken
            Dim state As New CancellationToken With {
                .RenderLoopId = renderId
                                }
            ' Callers always pass a new Guid, so the entry is added; the update function only
            ' ensures the map holds this state in any case.
            Me._cancelTokens.AddOrUpdate(renderId, state, Function(key, oldValue) state)
            Return state
        End Function

        Private Sub DoRender(state As CancellationToken)
            ' Exceptions from the format calls are logged and swallowed, so neither caller sees
            ' them.
            Try
                PreviewRendering(state)
                FinalRendering(state)
                Log.Trace($"Rendering finished #{state.RenderLoopId}.")
            Catch ex As Exception
                Log.Error($"Render task aborted. #{state.RenderLoopId}")
            End Try

        End Sub

        Private Sub PreviewRendering(state As CancellationToken)
            If (Me._item.Format.SupportsLateFormatPreview) Then
                ' Without a late format the preview is the final output, so after it the state
                ' reports not rendering. For example, with preview supported and late format not
                ' supported, the states are (preview, rendering) then (not preview, not
                ' rendering), and the final phase is skipped.
                Dim isPreviewEqualsFinalFormat As Boolean = Not Me._item.Format.SupportsLateFormat
                SetRenderingState(state, True, True)
                If (Not state.IsCanceled) Then
                    Dim myPathFigures As ListOfPointsCollection = Me._item.Format.FormatForGraphPreview(Me._item,
                                                                                                        isPreviewEqualsFinalFormat)

                    SetRenderingState(state, False, Not isPreviewEqualsFinalFormat)
                    SetResult(state, myPathFigures)
                    Log.Trace($"#{state.RenderLoopId} Preview rendering finished.")
                End If
            End If
        End Sub

        Private Sub FinalRendering(state As CancellationToken)
            If (Me._item.Format.SupportsLateFormat) Then
                ' The final phase reports (not preview, rendering) before formatting and (not
                ' preview, not rendering) after it.
                SetRenderingState(state, False, True)
                If (Not state.IsCanceled) Then
                    Dim myPathFigures As ListOfPointsCollection = Me._item.Format.FormatForGraph(Me._item)

                    SetRenderingState(state, False, False)
                    SetResult(state, myPathFigures)
                    Log.Trace($"#{state.RenderLoopId} Final Rendering finished.")
                End If
            End If
        End Sub

        Private Sub SetResult(state As CancellationToken, myPathFigures As ListOfPointsCollection)
            If (Not state.IsCanceled) Then
                _lastResult = myPathFigures

                ' The event is posted to the UI scheduler and re-checks IsCanceled, since an abort
                ' may happen between posting and running. Inside a BeginRender task,
                ' AttachedToParent makes the posted work a child, so that task completes only
                ' after the posted work has run.
                Task.Factory.StartNew(Sub()
                                          If (Not state.IsCanceled) Then
                                              RaiseEvent RenderingResultUpdated(Me,
                                                                                New RenderManagerResultEventArgs(
                                                                                    state.RenderLoopId,
                                                                                    myPathFigures))
                                          End If
                                      End Sub,
                                      System.Threading.CancellationToken.None,
                                      TaskCreationOptions.AttachedToParent,
                                      UIDispatcherLocator.SchedulerFromSynchronizationContext)
            End If
        End Sub

        Private Sub SetRenderingState(state As CancellationToken, previewRendering As Boolean, rendering As Boolean)
            If (Not state.IsCanceled) Then
                Task.Factory.StartNew(Sub()
                                          ' This is the same re-check as in SetResult: an abort
                                          ' after posting suppresses the stale state.
                                          If (Not state.IsCanceled) Then
                                              RaiseEvent RenderingStateChanged(Me,
                                                                               New RenderManagerEventArgs(state.RenderLoopId) With {
                                                                                   .IsRendering = rendering,
                                                                                   .IsPreviewRendering = previewRendering
                                                                               })
                                          End If
                                      End Sub,
                                      System.Threading.CancellationToken.None,
                                      TaskCreationOptions.AttachedToParent,
                                      UIDispatcherLocator.SchedulerFromSynchronizationContext)
            End If
        End Sub


    End Class

End Namespace
