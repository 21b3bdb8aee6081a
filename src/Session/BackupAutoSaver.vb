' Keeps a crash-recovery copy of each measurement of the current session as its own XML file in a
' per-application folder under the temp path. Collection-change events from the session are
' forwarded to a file-name collection, which is handed SaveMeasurementToDisk and
' DeleteMeasurementFromDisk as callbacks. Saving starts a low-priority thread that writes a cloned
' measurement and then sets two per-file reset events. When the collection reports a file name
' set, a task waits on those events and raises MeasurementSaved and MeasurementBackupFinished. At
' start-up, CheckForOldMeasurements and GetAndAppendOldMeasurementsToSession load leftover
' untracked files, merge them into the session and track them, while DeleteOldMeasurements
' discards them instead.
Imports System.Collections.Concurrent
Imports System.Threading.Tasks
Imports System.IO.Abstractions
Imports Obdedex.LogWrapper
Imports Obdedex.MeasurementFramework
Imports Obdedex.MeasurementFramework.Exceptions
Imports Obdedex.MeasurementFramework.Measurement
Imports System.Threading
Imports System.ComponentModel
Imports System.Collections.Specialized
Imports System.Reflection
Imports System.IO
Imports Obdedex.MeasurementFramework.Session

Namespace Obdedex.MeasurementFramework.Session
  Public Class BackupAutoSaver
    Implements IDisposable

    Private Shared ReadOnly Log As New Logger("Obdedex.MeasurementFramework.Session.BackupAutoSaver")

    ''' <summary>
    ''' Backups live in &lt;temp&gt;/&lt;assembly name&gt;/Backup, and each file is named by a new
    ''' GUID plus .xml, so two saves practically never share a name.
    ''' </summary>
    Private Const BackupFolderName As String = "Backup"
    Private Const FileNameExtension As String = ".xml"

    Public Event MeasurementSaved As EventHandler(Of BackgroundAutoSaveEventArgs)
    Public Event MeasurementBackupFinished As EventHandler(Of BackgroundAutoSaveEventArgs)
    Public Event MeasurementDeleted As EventHandler(Of BackgroundAutoSaveEventArgs)

    Private _session As MeasurementSession
    Private _sessionSaver As SessionSaver

    ''' <summary>
    ''' Bookkeeping of which backup file belongs to which measurement, handed this class's save and
    ''' delete methods as the callbacks it uses for the files.
    ''' </summary>
    Private ReadOnly _measurementFileNames As New MeasurementFileNameCollection(
      AddressOf SaveMeasurementToDisk, AddressOf DeleteMeasurementFromDisk)

    ''' <summary>
    ''' One ManualResetEvent per backup file name, set once its XML is written; _waitForSave gates
    ''' MeasurementSaved and _waitForFinish gates MeasurementBackupFinished, and the waiter that
    ''' sees an entry signalled removes and disposes it.
    ''' </summary>
    Private ReadOnly _waitForSave As New ConcurrentDictionary(Of String, ManualResetEvent)
    Private ReadOnly _waitForFinish As New ConcurrentDictionary(Of String, ManualResetEvent)
    Private ReadOnly _saveThreads As New List(Of Thread)
    Private ReadOnly _fileSystem As IFileSystem
    Private _isDisposed As Boolean
    Private _backupDirectory As String
    ''' <summary>
    ''' Backups found on disk and not yet tracked, mapped to their file path; filled by
    ''' CheckForOldMeasurements or lazily by GetAndAppendOldMeasurementsToSession, and cleared after
    ''' appending or deleting.
    ''' </summary>
    Private _oldMeasurements As Dictionary(Of MeasurementSession, String)

    Public Sub New(ByVal initialSession As MeasurementSession)
      Me.New(New FileSystem(), initialSession)
    End Sub

    Public Sub New(fileSystem As IFileSystem, initialSession As MeasurementSession)
      If initialSession Is Nothing Then
        Throw New ArgumentNullException(NameOf(initialSession))
      End If

      Session = initialSession
      _fileSystem = fileSystem

      ' InitBackupDirectory reads _fileSystem, so it must run after the assignment above.
      InitBackupDirectory()

      ' must be added after BackupDirectory is set!
      AddHandler _measurementFileNames.FileNameSet, AddressOf OnFileNameSet
    End Sub

    ''' <summary>
    ''' Counts every file in the folder, including tracked and unreadable ones, so it can exceed the
    ''' Count that CheckForOldMeasurements reports.
    ''' </summary>
    Public Function HowManyFilesAreThereThatCouldBeBackups() As Integer
      Return _fileSystem.Directory.GetFiles(BackupDirectory).Count
    End Function

    Public Sub CheckForOldMeasurements(action As Action(Of MeasurementBackupsFoundArgs))
      If action Is Nothing Then
        Throw New ArgumentNullException(NameOf(action))
      End If

      ' Rescans on each call and replaces any earlier list; e.g. two leftover files, one corrupt,
      ' give Count 1, and the corrupt file is deleted during the scan. With no loadable file the
      ' callback is not invoked.
      _oldMeasurements = GetMeasurementsFromDisk()

      Dim args = New MeasurementBackupsFoundArgs(_oldMeasurements.Count)

      If args.Count > 0 Then
        action.Invoke(args)
      End If
    End Sub

    ''' <summary>
    ''' Scans the folder here if CheckForOldMeasurements was not called first; the result list is
    ''' built from the dictionary keys before the dictionary is cleared.
    ''' </summary>
    Public Function GetAndAppendOldMeasurementsToSession() As IEnumerable(Of SingleMeasurement)
      If _oldMeasurements Is Nothing Then
        _oldMeasurements = GetMeasurementsFromDisk()
      End If

      ' AppendToSession runs first, so each loaded file name is attached through SetFileName
      ' before AddToBackup hands the items to the file-name collection.
      AppendToSession(_oldMeasurements)
      AddToBackup()

      Dim result = ConvertToMeasurementsList(_oldMeasurements.Keys.ToList())

      _oldMeasurements.Clear()

      Return result
    End Function

    ''' <summary>
    ''' Flattens the items of every loaded session into one list, in dictionary order.
    ''' </summary>
    Private Shared Function ConvertToMeasurementsList(sessions As List(Of MeasurementSession)) _
      As IEnumerable(Of SingleMeasurement)
      Dim result As New List(Of SingleMeasurement)()
      For Each session As MeasurementSession In sessions
        result.AddRange(session.Measurements.Items)
      Next
      Return result
    End Function

    Private Sub AddToBackup()
      For Each session As MeasurementSession In _oldMeasurements.Keys
        _measurementFileNames.Add(session.Measurements.Items)
      Next
    End Sub

    ''' <summary>
    ''' Deletes each leftover file and disposes its loaded session; does nothing if no scan has
    ''' happened yet.
    ''' </summary>
    Public Sub DeleteOldMeasurements()
      If _oldMeasurements IsNot Nothing Then
        For Each session As KeyValuePair(Of MeasurementSession, String) In _oldMeasurements
          DeleteMeasurementFromDisk(session.Value)
          session.Key.Dispose()
        Next

        _oldMeasurements.Clear()
      End If
    End Sub

    ''' <summary>
    ''' Only the first item of each loaded session receives the file name, matching
    ''' SaveBackupSession, which writes one measurement per file; First throws on a loaded session
    ''' with no items.
    ''' </summary>
    Private Sub AppendToSession(sessions As Dictionary(Of MeasurementSession, String))
      For Each session As KeyValuePair(Of MeasurementSession, String) In sessions
        _session.Measurements.Items.AddRange(session.Key.Measurements.Items)

        _measurementFileNames.SetFileName(session.Key.Measurements.Items.First(), session.Value)
      Next
    End Sub

    ''' <summary>
    ''' Files already tracked by the file-name collection are skipped; a file that fails to open is
    ''' logged and deleted at once instead of being returned.
    ''' </summary>
    Private Function GetMeasurementsFromDisk() _
      As Dictionary(Of MeasurementSession, String)
      Dim result = New Dictionary(Of MeasurementSession, String)

      For Each fileName In _fileSystem.Directory.GetFiles(BackupDirectory)
        Dim isAlreadyThere = _measurementFileNames.ContainsFileName(fileName)
        If Not isAlreadyThere Then
          Try
            result.Add(MeasurementSession.Open(_fileSystem, fileName), fileName)
          Catch ex As Exception
            Log.Warn("Error while restoring measurement - deleting faulted measurement", ex)

            DeleteMeasurementFromDisk(fileName)
          End Try
        End If
      Next

      Return result
    End Function

    Private Sub AddEventHandlerSession()
      If _session IsNot Nothing Then
        AddHandler _session.Measurements.CollectionChanged, AddressOf OnMeasurementCollectionChanged

        AddHandler _session.PropertyChanged, AddressOf OnPropertyChangedInSession
      End If
    End Sub

    ''' <summary>
    ''' When SessionHasChanged turns false, every tracked backup is removed through RemoveAll.
    ''' </summary>
    Private Sub OnPropertyChangedInSession(sender As Object, e As PropertyChangedEventArgs)
      If e.PropertyName = MeasurementSession.SessionHasChangedProperty Then
        If Not _session.SessionHasChanged Then
          _measurementFileNames.RemoveAll()
        End If
      End If
    End Sub

    Private Sub RemoveEventHandlerSession()
      If _session IsNot Nothing Then
        RemoveHandler _session.Measurements.CollectionChanged, AddressOf OnMeasurementCollectionChanged
        RemoveHandler _session.PropertyChanged, AddressOf OnPropertyChangedInSession
      End If
    End Sub

    ''' <summary>
    ''' Falls back to the executing assembly when there is no entry assembly, so the folder is named
    ''' after an application either way; the directory is created only if missing.
    ''' </summary>
    Private Sub InitBackupDirectory()
      Dim assembly = Reflection.Assembly.GetEntryAssembly()
      If assembly Is Nothing Then
        assembly = Reflection.Assembly.GetExecutingAssembly()
      End If

      _backupDirectory = Path.Combine(Path.GetTempPath(), ReplaceNonFolderChars(assembly.GetName().Name),
                                      BackupFolderName)

      If Not _fileSystem.Directory.Exists(_backupDirectory) Then
        _fileSystem.Directory.CreateDirectory(_backupDirectory)
      End If
    End Sub

    ''' <summary>
    ''' Invalid path characters are removed, not replaced; e.g. on Windows "My|App" becomes "MyApp".
    ''' </summary>
    Private Shared Function ReplaceNonFolderChars(assemblyName As String) As String
      Dim invalidPathChars = Path.GetInvalidPathChars()
      assemblyName = invalidPathChars.Aggregate(assemblyName, Function(current, c) current.Replace(c, ""))
      Return assemblyName
    End Function

    ''' <summary>
    ''' Reset passes the session's full current item list, because a reset event carries no item
    ''' lists; Move changes match no branch and are ignored.
    ''' </summary>
    Private Sub OnMeasurementCollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs)
      If e.Action = NotifyCollectionChangedAction.Add Then
        _measurementFileNames.Add(ToGenericIEnumerable(e.NewItems))
      ElseIf e.Action = NotifyCollectionChangedAction.Remove Then
        _measurementFileNames.Remove(ToGenericIEnumerable(e.OldItems))
      ElseIf e.Action = NotifyCollectionChangedAction.Replace Then
        _measurementFileNames.Replace(ToGenericIEnumerable(e.OldItems), ToGenericIEnumerable(e.NewItems))
      ElseIf e.Action = NotifyCollectionChangedAction.Reset Then
        _measurementFileNames.Reset(ToGenericIEnumerable(_session.Measurements.Items))
      End If
    End Sub

    Private Shared Function ToGenericIEnumerable(items As IList) As IEnumerable(Of SingleMeasurement)
      ' ToList takes a snapshot of the items.
      Return items.Cast(Of SingleMeasurement)().ToList().AsEnumerable()
    End Function

    ''' <summary>
    ''' Null or empty names are only logged, and any delete failure is logged rather than thrown, so
    ''' callers never get an exception from here.
    ''' </summary>
    Private Sub DeleteMeasurementFromDisk(fileName As String)
      Try
        If Not String.IsNullOrEmpty(fileName) Then
          _fileSystem.File.Delete(fileName)
        Else
          Log.Warn("Tried to delete measurement without name.")
        End If
      Catch ex As Exception
        Log.Error("Error while deleting auto saved backup measurement.", ex)
      End Try
    End Sub

    ''' <summary>
    ''' Raises MeasurementDeleted after the delete attempt even when that attempt failed and was
    ''' only logged.
    ''' </summary>
    Private Sub DeleteMeasurementFromDisk(measurement As SingleMeasurement, path As String)
      DeleteMeasurementFromDisk(path)

      RaiseEvent MeasurementDeleted(Me, New BackgroundAutoSaveEventArgs(measurement, path))
    End Sub

    ''' <summary>
    ''' Returns the file name at once while the file is written in the background; the wait events
    ''' are registered before the thread starts so SignalizeForEvents finds their entries.
    ''' </summary>
    Private Function SaveMeasurementToDisk(measurement As SingleMeasurement) As String
      ' Prunes finished threads so the list holds only those Dispose may still need to stop.
      ClearThreadList()

      Dim fileName = Path.Combine(_backupDirectory, Guid.NewGuid().ToString() + FileNameExtension)

      AddWait(fileName)

      ' use a thread to not block the UI thread
      Dim saveThread = New Thread(AddressOf SaveToDiskWorker)
      saveThread.Priority = ThreadPriority.Lowest
      ' The measurement and file name travel as one tuple because a parameterized thread start
      ' takes a single Object.
      saveThread.Start(New Tuple(Of SingleMeasurement, String)(measurement, fileName))

      _saveThreads.Add(saveThread)

      Return fileName
    End Function

    Private Sub ClearThreadList()
      Dim stoppedThreads As New List(Of Thread)()
      For Each saveThread In _saveThreads
        If saveThread.ThreadState = Threading.ThreadState.Stopped Then
          stoppedThreads.Add(saveThread)
        End If
      Next
      For Each stoppedThread In stoppedThreads
        _saveThreads.Remove(stoppedThread)
      Next
    End Sub

    <System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Reliability",
      "CA2000:Dispose objects before losing scope")>
    Private Sub AddWait(fileName As String)
      ' If the name is already registered, GetOldValueIfAlreadyThere resets and keeps the existing
      ' event, and the event created here is not stored.
      Dim wait As New ManualResetEvent(False)

      Dim waitFinish As New ManualResetEvent(False)

      Me._waitForSave.AddOrUpdate(fileName, wait, AddressOf GetOldValueIfAlreadyThere)
      Me._waitForFinish.AddOrUpdate(fileName, waitFinish, AddressOf GetOldValueIfAlreadyThere)
    End Sub

    Private Shared Function GetOldValueIfAlreadyThere(key As String,
                                                      oldValue As ManualResetEvent) As ManualResetEvent
      oldValue.Reset()
      Return oldValue
    End Function

    ''' <summary>
    ''' Clone or save errors are logged and swallowed, so the events for this file stay unset and
    ''' the waiters in OnFileNameSet run into their timeout.
    ''' </summary>
    Private Sub SaveToDiskWorker(inputMeasurementAndFileName As Object)
      Dim measurementAndFileName =
        DirectCast(inputMeasurementAndFileName, Tuple(Of SingleMeasurement, String))

      Dim originalMeasurement = measurementAndFileName.Item1
      Dim fileName = measurementAndFileName.Item2
      Try
        ' The background thread writes a separate measurement with its own item collection instead
        ' of the live one.
        Dim clonedMeasurement = GetClonedMeasurement(originalMeasurement)

        SaveBackupSession(clonedMeasurement, fileName)
      Catch ex As Exception
        Log.Error("Error while auto saving backup of measurement in background", ex)
      End Try
    End Sub

    ''' <summary>
    ''' The one-measurement backup session takes the live collection's Parent and uses the file name
    ''' as its path; session and collection are disposed even when saving throws, and the events are
    ''' set only after a successful save.
    ''' </summary>
    Private Sub SaveBackupSession(measurement As SingleMeasurement, fileName As String)
      Dim backupMeasurements As New MeasurementCollection()

      Dim backupSession As MeasurementSession = Nothing

      Try
        backupMeasurements.Items.Parent = _session.Measurements.Items.Parent
        backupMeasurements.Items.Add(measurement)

        backupSession = New MeasurementSession(backupMeasurements, fileName)

        SessionSaver.SaveAsXml(_fileSystem, backupSession, fileName)

        SignalizeForEvents(fileName)
      Finally
        If backupSession IsNot Nothing Then
          backupSession.Dispose()
        End If

        If backupMeasurements IsNot Nothing Then
          backupMeasurements.Dispose()
        End If
      End Try
    End Sub

    Private Sub SignalizeForEvents(fileName As String)
      _waitForSave(fileName).Set()
      _waitForFinish(fileName).Set()
    End Sub

    ''' <summary>
    ''' Builds an empty measurement holding the same items, marked Finished; derived classes may
    ''' override the copy.
    ''' </summary>
    Protected Overridable Function GetClonedMeasurement(orgMeasurement As SingleMeasurement) As SingleMeasurement
      If orgMeasurement Is Nothing Then
        Throw New ArgumentNullException(NameOf(orgMeasurement))
      End If

      Dim result As SingleMeasurement = SingleMeasurement.GetCompletelyEmpty()

      result.MeasurementItemCollection.AddRange(orgMeasurement.MeasurementItemCollection)

      result.SetState(MeasurementState.Finished)

      Return result
    End Function

    ''' <summary>
    ''' Waiting runs on a task so the caller is not blocked. MeasurementSaved fires only if the save
    ''' event was set in time, while MeasurementBackupFinished fires after the second wait whatever
    ''' its outcome; e.g. after a failed save it comes about 200 seconds later, with no
    ''' MeasurementSaved.
    ''' </summary>
    Private Sub OnFileNameSet(sender As Object, e As BackgroundAutoSaveEventArgs)
      Dim fileName = e.BackupFileName
      Task.Factory.StartNew(Sub()
                              If GetDoRaiseEventAndHandleWait(_waitForSave, fileName) Then
                                RaiseEvent MeasurementSaved(Me, e)
                              End If

                              GetDoRaiseEventAndHandleWait(_waitForFinish, fileName)

                              RaiseEvent MeasurementBackupFinished(Me, e)
                            End Sub)
    End Sub

    Private Function GetDoRaiseEventAndHandleWait(wait As ConcurrentDictionary(Of String, ManualResetEvent),
                                                  fileName As String) As Boolean
      ' On a timeout the event stays registered and the function returns its default False; on
      ' success the entry is removed and disposed, so each event is consumed once.
      If wait(fileName).WaitOne(TimeoutInMilliseconds) Then
        GetDoRaiseEventAndHandleWait = True

        Dim waitToDispose As ManualResetEvent = Nothing
        wait.TryRemove(fileName, waitToDispose)
        If waitToDispose IsNot Nothing Then
          waitToDispose.Dispose()
        End If
      End If
    End Function

    ''' <summary>
    ''' 100000 ms, i.e. 100 seconds per wait; derived classes can change it.
    ''' </summary>
    Protected Property TimeoutInMilliseconds As Integer = 100000

    ''' <summary>
    ''' Write-only from outside; when none was set, the getter hands out a new SessionSaver on every
    ''' read.
    ''' </summary>
    <Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Design", "CA1044:PropertiesShouldNotBeWriteOnly")>
    Protected Friend Property SessionSaver As SessionSaver
      Private Get
        Dim result As SessionSaver

        If _sessionSaver IsNot Nothing Then
          result = _sessionSaver
        Else
          result = New SessionSaver()
        End If

        Return result
      End Get

      Set(value As SessionSaver)
        _sessionSaver = value
      End Set
    End Property

    ''' <summary>
    ''' Unhooks all handlers first so no new saves start, then aborts running save threads and
    ''' disposes each remaining wait event; _isDisposed is set even when disposing is False.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
      If Not Me._isDisposed Then
        If disposing Then
          RemoveHandler _measurementFileNames.FileNameSet, AddressOf OnFileNameSet

          RemoveEventHandlerSession()

          For Each saveThread In _saveThreads
            saveThread.Abort()
          Next
          _saveThreads.Clear()

          For Each wait In _waitForFinish
            wait.Value.Dispose()
          Next
          _waitForFinish.Clear()

          For Each wait In _waitForSave
            wait.Value.Dispose()
          Next
          _waitForSave.Clear()
        End If
      End If

      _isDisposed = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
      ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
      Dispose(True)
      GC.SuppressFinalize(Me)
    End Sub

    Public ReadOnly Property BackupDirectory As String
      Get
        Return _backupDirectory
      End Get
    End Property

    Public Property Session As MeasurementSession
      Get
        Return _session
      End Get
      Set(value As MeasurementSession)
        ' Assigning the same instance does nothing; a different session first drops every tracked
        ' backup of the old one, then gets the handlers.
        If _session IsNot value Then
          RemoveEventHandlerSession()

          ' remove possible old measurements
          _measurementFileNames.RemoveAll()

          _session = value

          AddEventHandlerSession()
        End If
      End Set
    End Property
  End Class

  ''' <summary>
  ''' Carries how many leftover backups were loaded, for the CheckForOldMeasurements callback.
  ''' </summary>
  Public Class MeasurementBackupsFoundArgs
    Public ReadOnly Property Count As Integer

    Public Sub New(count As Integer)
      Me.Count = count
    End Sub
  End Class
End Namespace
