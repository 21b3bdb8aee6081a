' Provides process-wide access to a UI dispatcher, a synchronization context and a matching task
' scheduler. Each is filled lazily on first read from the reading thread's state. SetNew fills all
' three together under a lock. Release clears them so that the next read captures fresh ones, and
' TestInit does both at once. The DispatchOrNot helpers run a delegate inline when the caller is
' already on the dispatcher's thread, and marshal it through the dispatcher otherwise.
Imports System.Threading.Tasks
Imports System.Windows
Imports System.Windows.Threading
Imports Obdedex.MeasurementFramework.Common

Namespace Obdedex.MeasurementFramework.Measurement

    Public NotInheritable Class UIDispatcherLocator
        ''' <summary>
        ''' These shared fields stay empty until a property is first read, and become empty again
        ''' after Release.
        ''' </summary>
        Shared _uiDispatcher As Dispatcher

        Shared _syncContextScheduler As TaskScheduler
        Shared _synchronizationContext As System.Threading.SynchronizationContext

        Private Shared ReadOnly Lock As New Object()

        Public Shared ReadOnly Property UIDispatcher As Dispatcher
            Get
                If _uiDispatcher Is Nothing Then
                    SetNew()
                End If

                Return _uiDispatcher
            End Get
        End Property

        Public Shared ReadOnly Property SchedulerFromSynchronizationContext As TaskScheduler
            Get
                ' Checks the context rather than the scheduler; SetNewScheduler assigns both
                ' together, so either one works as the marker.
                If _synchronizationContext Is Nothing Then
                    SetNew()
                End If

                Return _syncContextScheduler
            End Get
        End Property

        Public Shared ReadOnly Property SynchronizationContext As System.Threading.SynchronizationContext
            Get
                If _synchronizationContext Is Nothing Then
                    SetNew()
                End If

                Return _synchronizationContext
            End Get
        End Property

        Private Shared Sub SetNew()
            SyncLock Lock
                SetDispatcher()
                SetNewScheduler()
            End SyncLock
        End Sub

        Public Shared Sub Release()
            ReleaseOldDispatcher()
            ReleaseOldSyncContext()
        End Sub

        ''' <summary>
        ''' Re-captures the dispatcher and context from whichever thread calls it.
        ''' </summary>
        Public Shared Sub TestInit()
            Release()
            SetNew()
        End Sub

        Private Shared Sub ReleaseOldSyncContext()
            _synchronizationContext = Nothing
            _syncContextScheduler = Nothing
        End Sub

        Private Shared Sub ReleaseOldDispatcher()
            If _uiDispatcher Is Nothing Then Exit Sub
            ' The old dispatcher is shut down asynchronously at Background priority, so work
            ' already queued at higher priority still runs. The application's dispatcher and the
            ' calling thread's own are kept running, because the next read hands them back.
            If Application.Current Is Nothing AndAlso Not _uiDispatcher.CheckAccess() Then
                _uiDispatcher.BeginInvokeShutdown(DispatcherPriority.Background)
            End If
            ' Cleared in every case so that the next read runs SetDispatcher again.
            _uiDispatcher = Nothing
        End Sub

        Private Shared Sub SetNewScheduler()
            ' TaskScheduler.FromCurrentSynchronizationContext throws when no context is current.
            ' So a thread without one first gets a plain SynchronizationContext installed and uses
            ' StaTaskScheduler.StaTaskSchedulerFor1 instead.
            If System.Threading.SynchronizationContext.Current Is Nothing Then
                _synchronizationContext = New System.Threading.SynchronizationContext()
                System.Threading.SynchronizationContext.SetSynchronizationContext(_synchronizationContext)
                _syncContextScheduler = StaTaskScheduler.StaTaskSchedulerFor1
            Else
                _synchronizationContext = System.Threading.SynchronizationContext.Current
                _syncContextScheduler = TaskScheduler.FromCurrentSynchronizationContext()
            End If
        End Sub

        Public Shared Sub DispatchOrNot(procedure As Action)
            ' When the caller is off the dispatcher's thread, this blocks until the procedure has
            ' run there.
            If UIDispatcher.CheckAccess = False Then
                UIDispatcher.Invoke(procedure)
            Else
                procedure.Invoke()
            End If
        End Sub

        ''' <summary>
        ''' When the caller is already on the dispatcher's thread, the procedure runs synchronously
        ''' and priority is ignored.
        ''' </summary>
        Public Shared Sub DispatchOrNotAsync(procedure As Action, Optional priority As DispatcherPriority = DispatcherPriority.Normal)
            If UIDispatcher.CheckAccess = False Then
                UIDispatcher.BeginInvoke(procedure, priority)
            Else
                procedure.Invoke()
            End If
        End Sub

        Public Shared Function DispatchOrNot(procedure As Func(Of Object)) As Object
            If UIDispatcher.CheckAccess = False Then
                Return UIDispatcher.Invoke(procedure)
            End If

            Return procedure.Invoke()
        End Function

        Private Sub New()
            ' nicht implementieren, damit es nicht erstellt werden kann
        End Sub

        Private Shared Sub SetDispatcher()
            ' The running application's dispatcher takes precedence; otherwise
            ' Dispatcher.CurrentDispatcher returns the calling thread's dispatcher, creating one
            ' if needed.
            If Application.Current IsNot Nothing Then
                _uiDispatcher = Application.Current.Dispatcher
            Else
                _uiDispatcher = Dispatcher.CurrentDispatcher
            End If
        End Sub
    End Class
End Namespace
