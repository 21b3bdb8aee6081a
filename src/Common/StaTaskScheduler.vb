Imports System.Collections.Concurrent
Imports System.Threading

Namespace Obdedex.MeasurementFramework.Common

    ''' <summary>
    ''' A task scheduler that runs its tasks on a fixed number of dedicated STA threads.
    ''' </summary>
    Public NotInheritable Class StaTaskScheduler
        Inherits TaskScheduler
        Implements IDisposable

        ''' <summary>
        ''' A scheduler with one STA thread, so its tasks run one after the other on the same thread.
        ''' </summary>
        Public Shared ReadOnly StaTaskSchedulerFor1 As TaskScheduler = New StaTaskScheduler(1)

        Private _tasks As BlockingCollection(Of Task)
        Private ReadOnly _threads As List(Of Thread)

        ''' <summary>
        ''' Starts the given number of STA background threads that run the queued tasks.
        ''' </summary>
        ''' <param name="numberOfThreads">The number of threads.</param>
        Public Sub New(numberOfThreads As Integer)
            Me._tasks = New BlockingCollection(Of Task)()
            Me._threads = New List(Of Thread)

            For i = 1 To numberOfThreads
                Dim thread As New Thread(AddressOf Me.Work)
                thread.IsBackground = True
                thread.SetApartmentState(ApartmentState.STA)
                Me._threads.Add(thread)
            Next

            For Each thread In Me._threads
                thread.Start()
            Next
        End Sub

        ''' <summary>
        ''' Runs queued tasks until the scheduler is disposed.
        ''' </summary>
        Private Sub Work()
            For Each queuedTask In Me._tasks.GetConsumingEnumerable()
                TryExecuteTask(queuedTask)
            Next
        End Sub

        Protected Overrides Sub QueueTask(task As Task)
            Me._tasks.Add(task)
        End Sub

        ''' <summary>
        ''' A task is run inline only on one of the scheduler's own threads.
        ''' </summary>
        Protected Overrides Function TryExecuteTaskInline(task As Task, taskWasPreviouslyQueued As Boolean) As Boolean
            Return Me._threads.Contains(Thread.CurrentThread) AndAlso TryExecuteTask(task)
        End Function

        Protected Overrides Function GetScheduledTasks() As IEnumerable(Of Task)
            Return Me._tasks.ToArray()
        End Function

        ''' <summary>
        ''' Lets the threads finish the queued tasks, waits for them and releases the queue.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If Me._tasks Is Nothing Then Return

            Me._tasks.CompleteAdding()
            For Each thread In Me._threads
                thread.Join()
            Next
            Me._tasks.Dispose()
            Me._tasks = Nothing
        End Sub

    End Class

End Namespace
