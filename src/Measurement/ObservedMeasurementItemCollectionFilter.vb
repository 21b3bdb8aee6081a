' Base class for a live, filtered view of a MeasurementItemCollection. The constructor subscribes
' to the source's CollectionChanged event. On each change, the derived class's UpdateCollection
' refreshes FilteredMeasurementItems, and then PropertyChanged announces that property. Derived
' classes can lock on LockObject, which is the source collection's SyncRoot. Dispose detaches the
' handler and disposes the filtered collection, after which both the source and filtered
' properties return Nothing.
Imports System.ComponentModel

Namespace Obdedex.MeasurementFramework.Measurement
    ''' <summary>In this class the MeasurementItemCollection changes are listend and filered. The filtered collection is then accessed via the FilteredMeasurementItems property</summary>
    Public MustInherit Class ObservedMeasurementItemCollectionFilter
        Implements IDisposable
        Implements INotifyPropertyChanged
        ''' <summary>This function is called when the MeasurementItemCollection was changed.</summary>
        Protected MustOverride Sub UpdateCollection(sender As Object, e As Specialized.NotifyCollectionChangedEventArgs)

        Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

        Private _measurementItems As MeasurementItemCollection
        ''' <summary>
        ''' Starts as an empty collection, so readers see an empty view until the first source
        ''' change, unless a derived class sets it earlier through the protected setter.
        ''' </summary>
        Private _filteredMeasurementItems As MeasurementItemCollection = New MeasurementItemCollection()
        <Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Usage", "CA2227:CollectionPropertiesShouldBeReadOnly")>
        Public Property FilteredMeasurementItems As MeasurementItemCollection
            Get
                Return _filteredMeasurementItems
            End Get
            Protected Set(value As MeasurementItemCollection)
                _filteredMeasurementItems = value
            End Set
        End Property

        Protected ReadOnly Property MeasurementItems As MeasurementItemCollection
            Get
                Return _measurementItems
            End Get
        End Property

        ''' <summary>
        ''' Cleared on dispose together with the source reference.
        ''' </summary>
        Private _lockObject As Object
        Protected ReadOnly Property LockObject As Object
            Get
                Return _lockObject
            End Get
        End Property

        Protected Sub New(measurementItems As MeasurementItemCollection)
            If measurementItems Is Nothing Then Throw New ArgumentNullException("measurementItems")
            _measurementItems = measurementItems
            ' Taken from the source so that derived classes synchronise on the same object as
            ' other code that locks that collection's SyncRoot.
            _lockObject = DirectCast(measurementItems, ICollection).SyncRoot
            ' Through this handler the source holds a reference to this object until Dispose
            ' removes it, so an undisposed filter stays alive and keeps reacting for as long as
            ' the source does.
            AddHandler _measurementItems.CollectionChanged, AddressOf MeasurementItemsCollectionChanged
        End Sub

        ''' <summary>
        ''' UpdateCollection runs first so PropertyChanged listeners read the already updated
        ''' filtered collection; both run on whichever thread raised the source event.
        ''' </summary>
        Private Sub MeasurementItemsCollectionChanged(sender As Object, e As Specialized.NotifyCollectionChangedEventArgs)
            UpdateCollection(sender, e)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("FilteredMeasurementItems"))
        End Sub

#Region "IDisposable Support"
        Private _disposedValue As Boolean

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Protected Overridable Sub Dispose(disposing As Boolean)
            ' Only the first call does cleanup; later calls find the flag set and do nothing.
            If Not Me._disposedValue Then
                If disposing Then
                    If _measurementItems IsNot Nothing Then
                        RemoveHandler _measurementItems.CollectionChanged, AddressOf MeasurementItemsCollectionChanged
                    End If
                    _measurementItems = Nothing
                    _lockObject = Nothing

                    ' The filtered collection belongs to this object and is disposed with it,
                    ' including one assigned by a derived class.
                    If _filteredMeasurementItems IsNot Nothing Then
                        _filteredMeasurementItems.Dispose()
                        _filteredMeasurementItems = Nothing
                    End If
                End If
            End If
            Me._disposedValue = True
        End Sub

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region

    End Class
End Namespace
