' Keeps track of which file each measurement was saved to, so that saved files follow measurements
' as they join, leave or are replaced in the session. Add stores a measurement with a placeholder
' name and subscribes to its state changes. When a measurement reaches Finished, the save callback
' writes it and returns a name; that name is stored and FileNameSet is raised. Remove, RemoveAll,
' Reset and Replace unsubscribe dropped measurements and pass their stored name to the delete
' callback. One lock guards the dictionary, and Reset and Replace call Add and Remove while
' holding it, which works because SyncLock is re-entrant on the same thread.
Namespace Obdedex.MeasurementFramework.Session
    Friend Class MeasurementFileNameCollection
        Private ReadOnly _measurementsLock As New Object()
        Private ReadOnly _measurements As New Dictionary(Of Measurement.SingleMeasurement, String)
        ''' <summary>
        ''' A single delegate instance is shared by every AddHandler and RemoveHandler call in this
        ''' class.
        ''' </summary>
        Private ReadOnly _onMeasurementStateChangedDelegate As EventHandler(Of Measurement.MeasurementStateChangedEventArgs) = AddressOf OnMeasurementStateChanged
        Private ReadOnly _saveCallback As Func(Of Measurement.SingleMeasurement, String)
        Private ReadOnly _deleteCallback As Action(Of Measurement.SingleMeasurement, String)
        Public Event FileNameSet As EventHandler(Of BackgroundAutoSaveEventArgs)

        Public Sub New(measurementSaveCallback As Func(Of Measurement.SingleMeasurement, String), measurementDeleteCallback As Action(Of Measurement.SingleMeasurement, String))
            _saveCallback = measurementSaveCallback
            _deleteCallback = measurementDeleteCallback
        End Sub

        Public Sub RemoveAll()
            SyncLock _measurementsLock
                For Each kvp In _measurements
                    ' The handler is detached before the file is deleted, so a late Finished event
                    ' cannot save a measurement that is being dropped; Clear runs after the loop
                    ' because the dictionary cannot change during For Each.
                    RemoveHandler kvp.Key.MeasurementStateChanged, _onMeasurementStateChangedDelegate
                    _deleteCallback(kvp.Key, kvp.Value)
                Next
                _measurements.Clear()
            End SyncLock
        End Sub

        Public Sub Remove(oldItems As IEnumerable(Of Measurement.SingleMeasurement))
            For Each singleMeasurement In oldItems
                ' Runs outside the lock; detaching a handler that was never attached does nothing,
                ' so items that are not in the collection pass through harmlessly.
                RemoveHandler singleMeasurement.MeasurementStateChanged, _onMeasurementStateChangedDelegate
                SyncLock _measurementsLock
                    If _measurements.ContainsKey(singleMeasurement) Then
                        Dim fileName = _measurements(singleMeasurement)
                        _measurements.Remove(singleMeasurement)
                        _deleteCallback(singleMeasurement, fileName)
                    End If
                End SyncLock
            Next
        End Sub

        Public Sub Add(newItems As IEnumerable(Of Measurement.SingleMeasurement))
            For Each singleMeasurement In newItems
                SyncLock _measurementsLock
                    ' Duplicates are ignored, so a measurement is subscribed at most once and
                    ' keeps any name it already has.
                    If Not _measurements.ContainsKey(singleMeasurement) Then
                        _measurements.Add(singleMeasurement, "")
                        AddHandler singleMeasurement.MeasurementStateChanged, _onMeasurementStateChangedDelegate
                    End If
                End SyncLock
            Next
        End Sub

        Friend Sub SetFileName(singleMeasurement As Measurement.SingleMeasurement, fileName As String)
            SyncLock _measurementsLock
                _measurements(singleMeasurement) = fileName
            End SyncLock
        End Sub

        Private Sub OnMeasurementStateChanged(sender As Object, e As Measurement.MeasurementStateChangedEventArgs)
            ' Only the transition to Finished triggers a save; every other state is ignored. The
            ' save runs on the thread that raised the event.
            If e.NewState = Measurement.MeasurementState.Finished Then
                RaiseEventSaveMeasurement(sender)
            End If
        End Sub

        Private Sub RaiseEventSaveMeasurement(sender As Object)
            ' Throws InvalidCastException if the event sender is not a SingleMeasurement.
            Dim singleMeasurement = CType(sender, Measurement.SingleMeasurement)
            ' The save callback runs outside the lock, and the lock is only taken again to store
            ' the returned name.
            Dim fileName = _saveCallback(singleMeasurement)
            SetFileName(singleMeasurement, fileName)
            RaiseEvent FileNameSet(sender, New BackgroundAutoSaveEventArgs(singleMeasurement, fileName))
        End Sub

        Public Sub Reset(newItems As IEnumerable(Of Measurement.SingleMeasurement))
            SyncLock _measurementsLock
                ' Example: stored {A, B} and new {B, C} adds C and then removes A, passing A's
                ' file name to the delete callback.
                Dim addedItems = newItems.Where(Function(i) Not _measurements.ContainsKey(i))
                ' ToList is needed because the Where query reads _measurements, which Add changes.
                Add(addedItems.ToList())
                Dim removedItems = _measurements.Where(Function(v) Not newItems.Contains(v.Key)).Select(Function(kvp) kvp.Key)
                ' Materialized first, because enumerating the dictionary lazily while Remove
                ' deletes entries would throw.
                Remove(removedItems.ToList())
            End SyncLock
        End Sub

        Public Sub Replace(oldItems As IEnumerable(Of Measurement.SingleMeasurement), newItems As IEnumerable(Of Measurement.SingleMeasurement))
            ' Both sequences are enumerated more than once. An item that appears in both keeps its
            ' saved file and its name.
            If oldItems.Count <> newItems.Count Then
                ' Example: two old items and three new ones throw here, before any change is made.
                Throw New ArgumentException("OldItems and NewItems have to have same number of elements.")
            End If
            SyncLock _measurementsLock
                ' Only items that do not reappear are removed. Add then skips items that are
                ' already stored.
                Remove(oldItems.Except(newItems).ToList())
                Add(newItems)
            End SyncLock
        End Sub

        Public Function ContainsFileName(fileName As String) As Boolean
            SyncLock _measurementsLock
                ' ContainsValue scans every entry, so the cost grows with the number of
                ' measurements.
                Return _measurements.ContainsValue(fileName)
            End SyncLock
        End Function
    End Class

    <Serializable>
    Public Class MeasurementFileNameCollectionException
        Inherits Exception

        Public Sub New()
        End Sub

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub

        Public Sub New(message As String, innerExcepetion As Exception)
            MyBase.New(message, innerExcepetion)
        End Sub

        ''' <summary>
        ''' The serialization constructor lets instances be rebuilt when they cross a serialization
        ''' boundary.
        ''' </summary>
        Protected Sub New(info As Runtime.Serialization.SerializationInfo, context As Runtime.Serialization.StreamingContext)
            MyBase.New(info, context)
        End Sub
    End Class
End Namespace
