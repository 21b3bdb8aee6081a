Imports System.Collections.Concurrent
Imports System.Threading

Namespace Obdedex.MeasurementFramework.Util
    ''' <summary>
    ''' A task scheduler that runs its tasks on its own background threads of a fixed priority,
    ''' so that long computations such as rendering do not compete with the UI thread. One thread
    ''' per processor is started on the first task.
    ''' </summary>
    Public Class PriorityScheduler
        Inherits TaskScheduler

        Private Shared ReadOnly _belowNormal As New PriorityScheduler(ThreadPriority.BelowNormal)

        Private ReadOnly _tasks As New BlockingCollection(Of Task)()
        Private ReadOnly _priority As ThreadPriority
        Private ReadOnly _maximumConcurrencyLevel As Integer = Math.Max(1, Environment.ProcessorCount)
        Private ReadOnly _lock As New Object()
        Private _threads As Thread()

        ''' <summary>
        ''' Gets the shared scheduler whose threads run at below-normal priority.
        ''' </summary>
        Public Shared ReadOnly Property BelowNormal As TaskScheduler
            Get
                Return _belowNormal
            End Get
        End Property

        Private Sub New(priority As ThreadPriority)
            Me._priority = priority
        End Sub

        Protected Overrides Function GetScheduledTasks() As IEnumerable(Of Task)
            Return Me._tasks.ToArray()
        End Function

        Protected Overrides Sub QueueTask(task As Task)
            Me._tasks.Add(task)
            Me.EnsureThreads()
        End Sub

        ''' <summary>
        ''' Tasks are never run inline, so they always run at this scheduler's priority.
        ''' </summary>
        Protected Overrides Function TryExecuteTaskInline(task As Task, taskWasPreviouslyQueued As Boolean) As Boolean
            Return False
        End Function

        Private Sub EnsureThreads()
            SyncLock Me._lock
                If Me._threads IsNot Nothing Then
                    Return
                End If

                Me._threads = New Thread(Me._maximumConcurrencyLevel - 1) {}
                For i As Integer = 0 To Me._threads.Length - 1
                    Dim worker As New Thread(AddressOf Me.Work) With {
                        .Name = String.Format("PriorityScheduler: {0}", i),
                        .Priority = Me._priority,
                        .IsBackground = True
                    }
                    Me._threads(i) = worker
                    worker.Start()
                Next
            End SyncLock
        End Sub

        Private Sub Work()
            For Each queuedTask As Task In Me._tasks.GetConsumingEnumerable()
                MyBase.TryExecuteTask(queuedTask)
            Next
        End Sub
    End Class
End Namespace
