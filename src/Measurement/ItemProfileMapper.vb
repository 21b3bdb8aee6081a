' Builds an ordered list of measurement items that mirrors a viewing profile's identifier triples.
' Each item is taken from the source collection when it is present there, and an empty filler item
' is inserted otherwise. The constructor subscribes to change events of both the source collection
' and the profile's item list, and any change in either triggers a full Rebuild rather than an
' incremental update. Consumers read the result through a read-only wrapper whose underlying
' collection is refilled in place, and Dispose detaches both handlers.
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports Obdedex.MeasurementFramework.Values
Imports Obdedex.MeasurementFramework.Types

Namespace Obdedex.MeasurementFramework.Measurement

    Public Class ItemProfileMapper
        Implements IDisposable
        Implements INotifyPropertyChanged

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Private _measurementItems As MeasurementItemCollection
        Private _profile As Profiles.ViewingProfile

        Private _items As New MeasurementItemCollection
        ''' <summary>
        ''' Wraps _items once; because Rebuild normally clears and refills that same instance, bound
        ''' consumers keep seeing current contents through this wrapper.
        ''' </summary>
        Private _itemsReadOnly As New ReadOnlyObservableCollection(Of Measurement.MeasurementItem)(_items)

        ''' <summary>
        ''' Held in a field so that Dispose removes exactly the delegate instance the constructor
        ''' added.
        ''' </summary>
        Private ReadOnly _onProfileItemCollectionChanged As NotifyCollectionChangedEventHandler = AddressOf OnProfileItemCollectionChanged

        Public Sub New(measurementItemCollection As MeasurementItemCollection, profile As Profiles.ViewingProfile)
            If measurementItemCollection Is Nothing Then
                Throw New ArgumentNullException(NameOf(measurementItemCollection))
            End If

            If profile Is Nothing Then
                Throw New ArgumentNullException(NameOf(profile))
            End If

            _measurementItems = measurementItemCollection
            _profile = profile

            AddHandler _measurementItems.CollectionChanged, AddressOf OnMeasurementItemCollectionChanged
            ' The profile's Items must implement INotifyCollectionChanged, otherwise this
            ' DirectCast throws InvalidCastException.
            AddHandler DirectCast(_profile.Items, INotifyCollectionChanged).CollectionChanged, _onProfileItemCollectionChanged

            Rebuild()
        End Sub

        Public ReadOnly Property Items As ReadOnlyObservableCollection(Of MeasurementItem)
            Get
                Return _itemsReadOnly
            End Get
        End Property

        Friend ReadOnly Property ItemsFriend As MeasurementItemCollection
            Get
                Return _items
            End Get
        End Property

        Private Sub OnMeasurementItemCollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs)
            Rebuild()
        End Sub

        Private Sub OnProfileItemCollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs)
            Rebuild()
        End Sub

        ''' <summary>
        ''' Order follows the profile, not the source: for profile triples A, B, C and a source
        ''' holding only A and C, the result is A, a filler for B, then C.
        ''' </summary>
        Private Sub Rebuild()
            If _items IsNot Nothing Then
                _items.Clear()
            Else
                _items = New MeasurementItemCollection
            End If

            ' Items are gathered first so that the target collection is only touched by one Clear
            ' and one AddRange.
            Dim toAdd As New Collection(Of MeasurementItem)
            If _profile IsNot Nothing AndAlso _measurementItems IsNot Nothing Then
                For Each id As MeasurementItemIdentifierTriple In _profile.Items
                    If _measurementItems.Contains(id) Then
                        toAdd.Add(_measurementItems(id))
                    Else
                        toAdd.Add(CreateFillerItem(id))
                    End If
                Next
            End If
            _items.AddRange(toAdd)

            ' Both notifications fire even though the properties still return the same objects, so
            ' bindings re-read them after each rebuild.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Items)))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(ItemsFriend)))
        End Sub

        Private Shared Function CreateFillerItem(id As MeasurementItemIdentifierTriple) As MeasurementItem
            ' The filler keeps the profile's slot occupied with an item whose Result is
            ' ValueBase.Empty.
            Return New MeasurementItem(id) With {.Result = ValueBase.Empty}
        End Function


#Region " IDisposable Support "

        Private _isDisposed As Boolean             ' Dient zur Erkennung redundanter Aufrufe.

        ReadOnly Property IsDisposed As Boolean
            Get
                Return _isDisposed
            End Get
        End Property

        ' IDisposable
        <Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Usage", "CA2213:DisposableFieldsShouldBeDisposed", MessageId:="_items")>
        Protected Overridable Sub Dispose(disposing As Boolean)
            ' The handler removal and field clearing below run whether or not disposing is true;
            ' only disposing the owned collection depends on it.
            If _isDisposed = False Then
                If disposing Then
                    _items.Dispose()
                End If

                If _measurementItems IsNot Nothing Then
                    RemoveHandler _measurementItems.CollectionChanged, AddressOf OnMeasurementItemCollectionChanged
                End If

                If _profile.Items IsNot Nothing Then
                    RemoveHandler DirectCast(_profile.Items, INotifyCollectionChanged).CollectionChanged, _onProfileItemCollectionChanged
                End If

                _measurementItems = Nothing
                _profile = Nothing

                _items = Nothing
                _itemsReadOnly = Nothing
            End If
            _isDisposed = True
        End Sub

        ' Dieser Code wird von Visual Basic hinzugefügt, um das Dispose-Muster richtig zu implementieren.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Ändern Sie diesen Code nicht. Fügen Sie oben in Dispose(disposing As Boolean) Bereinigungscode ein.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

#End Region

    End Class

End Namespace
