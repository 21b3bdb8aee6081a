Imports System.Collections.Specialized
Imports System.ComponentModel
Imports System.Runtime.Serialization
Imports Obdedex.MeasurementFramework.Session
Imports Obdedex.MeasurementFramework.Types
Imports Obdedex.MeasurementFramework.Values

Namespace Obdedex.MeasurementFramework.Measurement
''' <summary>
''' This class is designed to save several <see cref="MeasurementItem"/>s for a single <see cref="Session.Measurement"/>
''' into a common structure. The <see cref="SingleMeasurement"/> is assigned to a <see cref="Session.Measurement"/>.
''' </summary>
''' <remarks>
'''     This class stores the single measurement items as a <see cref="MeasurementItemCollection"/>.
'''     It can receive the result of measurement in different chunks and assembles them to this object.
'''     It has two parameters, the state of the measurement and its health. The state represents the state of the
'''     measuring process (e.g. aborted, running, etc.). The health adds additional information for the state, 
'''     especially if an error occurs.
''' </remarks>
<DataContract([Namespace]:="http://ns.vendor.example/MMF/", Name:="SingleMeasurement")>
Public Class SingleMeasurement
    Implements IMeasurementManipulation
    Implements IDisposable
    Implements INotifyPropertyChanged

#Region "Events"

    ''' <summary>
    ''' Both change events are raised through BeginInvoke on a delegate. Handlers run on a
    ''' thread-pool thread, the setter does not wait for them, and their order relative to each
    ''' other is not fixed.
    ''' </summary>
    Public Event MeasurementStateChanged As EventHandler(Of MeasurementStateChangedEventArgs)
    Public Event MeasurementHealthChanged As EventHandler(Of MeasurementHealthChangedEventArgs)

    ''' <summary>
    ''' PropertyChanged is raised synchronously, on the thread that changed the parent, the parent
    ''' collection or the item collection.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
#End Region

#Region "Properties"

    ''' <summary>
    ''' Gets the <see cref="MeasurementHealth"/> of this <see cref="SingleMeasurement"/>.
    ''' </summary>
    <DataMember(Order:=1)>
    Public Property MeasurementHealth As MeasurementHealth
        Get
            Return _measurementHealth
        End Get
        Protected Set
            ' Assigning the current health raises no event. This setter also runs during
            ' deserialization, which is why the raise delegates must exist by then.
            If Value <> _measurementHealth Then
                _measurementHealth = Value
                OnMeasurementHealthChanged(Me, New MeasurementHealthChangedEventArgs(Value))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Gets the <see cref="MeasurementState"/> of this <see cref="SingleMeasurement"/>.
    ''' </summary>
    <DataMember(Order:=2)>
    Public Property MeasurementState As MeasurementState
        Get
            Return _measurementState
        End Get
        Protected Set(ByVal value As MeasurementState)
            ' Assigning the current state raises no event, the same as for health.
            If value <> _measurementState Then
                _measurementState = value
                OnMeasurementStateChanged(Me, New MeasurementStateChangedEventArgs(value))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Holds the collection of the items of this <see cref="SingleMeasurement"/>.
    ''' </summary>
    ''' <remarks>
    ''' This might be a subset of the <see cref="MeasurementItem"/>s that are stored in the file as one
    ''' <see cref="SingleMeasurement"/> can be saved in several files.
    ''' </remarks>
    <DataMember(Order:=10)>
    Public Property MeasurementItemCollection As MeasurementItemCollection
        Get
            Return _measurementItemCollectionInternal
        End Get

        Private Set(ByVal value As MeasurementItemCollection)
            ' The handler is detached from the old collection so that it no longer raises
            ' PropertyChanged for this measurement.
            If (_measurementItemCollectionInternal IsNot Nothing) Then
                RemoveHandler _measurementItemCollectionInternal.CollectionChanged, _measurementItemCollectionChanged
            End If
            _measurementItemCollectionInternal = value
            ' Once disposed, a newly assigned collection gets no handler.
            If (_measurementItemCollectionInternal IsNot Nothing AndAlso (Not _disposedValue)) Then
                AddHandler _measurementItemCollectionInternal.CollectionChanged, _measurementItemCollectionChanged
            End If
        End Set
    End Property

    ''' <summary>
    ''' Not serialized. It returns -1 without a parent, -2 when the parent's Items is Nothing, and
    ''' -3 when this measurement is not in it; otherwise it returns the zero-based position.
    ''' </summary>
    <IgnoreDataMember>
    Public ReadOnly Property Index As Integer
        Get
            If _parent Is Nothing Then Return -1
            If _parent.Items Is Nothing Then Return -2
            If Not _parent.Items.Contains(Me) Then Return -3

            Return _parent.Items.IndexOf(Me)
        End Get
    End Property

    Friend Property Parent As MeasurementCollection
        Get
            Return _parent
        End Get
        Set(value As MeasurementCollection)
            ' The parent subscription moves with the parent, so only the current parent's changes
            ' re-announce Index.
            If (_parent IsNot Nothing) Then
                RemoveHandler _parent.CollectionChanged, _parentCollectionChanged
            End If
            _parent = value
            If (_parent IsNot Nothing AndAlso (Not _disposedValue)) Then
                AddHandler _parent.CollectionChanged, _parentCollectionChanged
            End If

            ' Raised on every assignment, including when the same parent is assigned again.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Index)))
        End Set
    End Property
#End Region

#Region "Event Parameters"

    ''' <summary>
    ''' Used for the <see cref="MeasurementStateChanged"/> events that are risen
    ''' by the <see cref="SingleMeasurement"/> object.
    ''' </summary>
    Private Delegate Sub MeasurementStateChangedDelegate(ByVal sender As Object, ByVal e As MeasurementStateChangedEventArgs)

    ''' <summary>
    ''' Used for the <see cref="MeasurementHealthChanged"/> events that are risen
    ''' by the <see cref="SingleMeasurement"/> object.
    ''' </summary>
    Private Delegate Sub MeasurementHealthChangedDelegate(ByVal sender As Object, ByVal e As MeasurementHealthChangedEventArgs)

#End Region

    Private _measurementState As MeasurementState
    Private _measurementHealth As MeasurementHealth
    Private _measurementItemCollectionInternal As MeasurementItemCollection

    ''' <summary>
    ''' These delegates are created in Initialize, which runs from the constructor and again before
    ''' deserialization, because the serializer does not run the constructor.
    ''' </summary>
    Private _parentCollectionChanged As EventHandler(Of NotifyCollectionChangedEventArgs)
    Private _measurementItemCollectionChanged As NotifyCollectionChangedEventHandler
    Private _raiseMeasurementStateChanged As MeasurementStateChangedDelegate
    Private _raiseMeasurementHealthChanged As MeasurementHealthChangedDelegate
    Private _parent As MeasurementCollection

    ''' <summary>
    ''' Creates an newly initialized, completely empty measurement containing nothing.
    ''' </summary>
    Public Shared Function GetCompletelyEmpty() As SingleMeasurement
        ' The constructor always adds a MeasurementId item, so the collection is cleared to leave
        ' no items at all.
        Dim createdMeasurement As New SingleMeasurement()

        createdMeasurement.MeasurementItemCollection.Clear()

        Return createdMeasurement
    End Function

    Public Sub New()
        ' Must run before the collection is assigned, because the collection setter attaches
        ' _measurementItemCollectionChanged.
        Initialize()

        MeasurementItemCollection = New MeasurementItemCollection()

        ' Runs after the collection exists, because adding the id writes into it.
        GenerateAndAddId()
    End Sub

    ''' <summary>
    ''' Each call creates a new random Guid under the fixed triple of MeasurementId, EmptySensor and
    ''' Empty.
    ''' </summary>
    Private Sub GenerateAndAddId()
        Dim triple = New MeasurementItemIdentifierTriple(StandardItemTypes.MeasurementId, StandardSensorTypes.EmptySensor, StandardDeviceTypes.Empty)
        Dim value = New ValueOfMeasurementId(New MeasurementId(Guid.NewGuid()))
        SetOrAddMeasurementItem(New MeasurementItem(value, triple))
    End Sub

    Protected Sub OnMeasurementStateChanged(ByVal sender As Object, ByVal e As MeasurementStateChangedEventArgs)
        ' The delegate is invoked asynchronously and the caller does not wait for it to finish.
        _raiseMeasurementStateChanged.BeginInvoke(sender, e, Nothing, Nothing)
    End Sub

    Protected Sub OnMeasurementHealthChanged(ByVal sender As Object, ByVal e As MeasurementHealthChangedEventArgs)
        _raiseMeasurementHealthChanged.BeginInvoke(sender, e, Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Sets or adds the passed <paramref name="value"/> with the <see cref="ItemType"/> <paramref name="itemType"/>
    ''' and the <see cref="SensorType"/> <paramref name="sensorType"/> to the <see cref="SingleMeasurement"/>.
    ''' </summary>
    ''' <param name="itemType">Denotes the concept of what is measured, e.g. Temperature</param>
    ''' <param name="sensorType">Denotes the hardware item, that is used, e.g. DS1877</param>
    ''' <param name="deviceType">Denotes the subtype of a <paramref name="itemType"/>, e.g.BR88; BladePressure</param>
    ''' <param name="value">Value of the MeasurmentItem, e.g. a value in the unit of °C.</param>
    ''' <exception cref="ArgumentNullException">
    ''' Thrown if <paramref name="itemType"/> or <paramref name="sensorType"/> or <paramref name="value"/> is/are null.
    ''' </exception>
    Friend Sub SetOrAddMeasurementItem(ByVal itemType As ItemType, ByVal sensorType As SensorType, ByVal deviceType As DeviceType, ByVal value As ValueBase) _
        Implements IMeasurementManipulation.SetOrAddMeasurementItem

        If itemType Is Nothing Then Throw New ArgumentNullException("itemType")
        If sensorType Is Nothing Then Throw New ArgumentNullException("sensorType")
        If deviceType Is Nothing Then Throw New ArgumentNullException("deviceType")
        If value Is Nothing Then Throw New ArgumentNullException("value")

        Dim tripleOfIdentifier As New MeasurementItemIdentifierTriple(itemType, sensorType, deviceType)

        ' A fresh item is built on every call. An existing item object with the same triple is not
        ' updated by this code.
        Dim measurementItem As New MeasurementItem(tripleOfIdentifier)
        measurementItem.Result = value

        SetOrAddMeasurementItem(measurementItem)
    End Sub

    ''' <summary>
    ''' The <paramref name="measurementItem"/> will be added or replaced in itemCollection of a <see cref="SingleMeasurement"/>.
    ''' </summary>
    ''' <param name="measurementItem"><see cref="MeasurementItem"/>, which should be added to a <see cref="SingleMeasurement"/>.</param>
    Friend Sub SetOrAddMeasurementItem(ByVal measurementItem As MeasurementItem) _
        Implements IMeasurementManipulation.SetOrAddMeasurementItem

        If measurementItem Is Nothing Then Throw New ArgumentNullException("measurementItem")

        ' Uses the backing field directly. There is no check that the collection exists.
        _measurementItemCollectionInternal.AddOrSet(measurementItem)
    End Sub

    ''' <summary>
    ''' Sets the state (<see cref="MeasurementState"/>) of the <see cref="SingleMeasurement"/> to the given <paramref name="state"/>.
    ''' </summary>
    ''' <param name="state">New state of the <see cref="SingleMeasurement"/>.</param>
    Friend Sub SetState(ByVal state As MeasurementState) Implements IMeasurementManipulation.SetState
        ' Goes through the property setter, so the no-change and async event rules apply.
        MeasurementState = state
    End Sub

    ''' <summary>
    ''' Sets the health (<see cref="MeasurementHealth"/>) of the <see cref="SingleMeasurement"/> to the given <paramref name="health"/>.
    ''' </summary>
    ''' <param name="health">New health of the <see cref="SingleMeasurement"/>.</param>
    Friend Sub SetHealth(ByVal health As MeasurementHealth) Implements IMeasurementManipulation.SetHealth
        MeasurementHealth = health
    End Sub

    <OnDeserializing>
    Private Sub OnDeserializing(ByVal context As StreamingContext)
        ' DataContractSerializer skips the constructor, so the delegates are created here before
        ' the setters that use them run.
        Initialize()
    End Sub

    <OnDeserialized>
    Private Sub OnDeserialized(ByVal context As StreamingContext)
        ' Data without a MeasurementId item gets a freshly generated one. An id that is present in
        ' the data is kept.
        If Not MeasurementItemCollection.ItemTypes.Contains(StandardItemTypes.MeasurementId) Then
            GenerateAndAddId()
        End If
    End Sub

    Private Sub Initialize()
        ' Event raising is wrapped in delegates so that OnMeasurementStateChanged and
        ' OnMeasurementHealthChanged can call BeginInvoke on them.
        _raiseMeasurementStateChanged = Sub(sender, e) RaiseEvent MeasurementStateChanged(sender, e)
        _raiseMeasurementHealthChanged = Sub(sender, e) RaiseEvent MeasurementHealthChanged(sender, e)
        _parentCollectionChanged = AddressOf OnParentCollectionChanged
        _measurementItemCollectionChanged = AddressOf OnMeasurementItemCollectionChanged
    End Sub

    Private Sub OnParentCollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs)
        ' A change in the parent collection can move this measurement, so Index is re-announced,
        ' and MeasurementItemCollection is announced as well.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Index)))
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(MeasurementItemCollection)))
    End Sub

    Private Sub OnMeasurementItemCollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(MeasurementItemCollection)))
    End Sub

#Region "IDisposable"

    Private _disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Overloads Sub Dispose(disposing As Boolean)
        ' Event handlers are removed only when disposing is True. The item collection is disposed
        ' and cleared on the first call either way.
        If (Not _disposedValue) Then
            If (disposing) Then
                RemoveEventHandler()
            End If

            If (_measurementItemCollectionInternal IsNot Nothing) Then

                _measurementItemCollectionInternal.Dispose()
                _measurementItemCollectionInternal.Clear()
            End If
        End If
        ' Set on every call, so later calls do nothing and collection setters attach no handlers.
        _disposedValue = True
    End Sub

    Private Sub RemoveEventHandler()
        If (_parent IsNot Nothing) Then
            RemoveHandler _parent.CollectionChanged, _parentCollectionChanged
        End If
        If (_measurementItemCollectionInternal IsNot Nothing) Then
            RemoveHandler _measurementItemCollectionInternal.CollectionChanged, _measurementItemCollectionChanged
        End If
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region
End Class
End Namespace
