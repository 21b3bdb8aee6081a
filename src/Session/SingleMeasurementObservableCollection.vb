Imports System.Runtime.Serialization
Imports Obdedex.MeasurementFramework.Common
Imports Obdedex.MeasurementFramework.Measurement

Namespace Obdedex.MeasurementFramework.Session

    ''' <summary>
    ''' The measurements of a <see cref="MeasurementCollection"/>. Every measurement that enters the
    ''' collection (Add, Insert, set, AddRange) gets <see cref="Parent"/> as its parent, and a
    ''' measurement that leaves it (Remove, Clear) loses it again. Result changes of the items of any
    ''' measurement are forwarded as <see cref="ResultInAnyMeasurementItemChanged"/>.
    ''' </summary>
    Public Class SingleMeasurementObservableCollection
        Inherits ObservableCollectionAddRange(Of SingleMeasurement)

        Private _parent As MeasurementCollection

        ''' <summary>
        ''' Raised when a result of any item of any measurement in the collection changes. The sender
        ''' is the one of the item collection's event.
        ''' </summary>
        Public Event ResultInAnyMeasurementItemChanged As EventHandler

        Public Sub New(ByVal parent As MeasurementCollection)
            MyBase.New()
            Me._parent = parent
        End Sub

        ''' <summary>
        ''' For the DataContractSerializer; the parent is set afterwards.
        ''' </summary>
        Private Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' The collection the measurements belong to. Setting it passes it on to every measurement.
        ''' </summary>
        Public Property Parent As MeasurementCollection
            Get
                Return Me._parent
            End Get
            Set(value As MeasurementCollection)
                Me._parent = value
                For Each measurement As SingleMeasurement In Me.Items
                    measurement.Parent = value
                Next
            End Set
        End Property

        ''' <summary>
        ''' Called after deserialization, once the parent is set: links every measurement to the
        ''' parent and listens to its item results.
        ''' </summary>
        Friend Sub OnDeserialized(ByVal context As StreamingContext)
            For Each measurement As SingleMeasurement In Me.Items
                Me.Attach(measurement)
            Next
        End Sub

        Protected Overrides Sub InsertItem(index As Integer, item As SingleMeasurement)
            ' Attached first, so the parent is known when CollectionChanged is raised.
            Me.Attach(item)
            MyBase.InsertItem(index, item)
        End Sub

        Protected Overrides Sub SetItem(index As Integer, item As SingleMeasurement)
            Dim oldItem As SingleMeasurement = Me.Items(index)
            Me.Detach(oldItem)
            Me.Attach(item)
            MyBase.SetItem(index, item)
        End Sub

        Protected Overrides Sub RemoveItem(index As Integer)
            Dim oldItem As SingleMeasurement = Me.Items(index)
            MyBase.RemoveItem(index)
            Me.Detach(oldItem)
        End Sub

        Protected Overrides Sub ClearItems()
            Dim oldItems As List(Of SingleMeasurement) = Me.Items.ToList()
            MyBase.ClearItems()
            For Each oldItem As SingleMeasurement In oldItems
                Me.Detach(oldItem)
            Next
        End Sub

        Protected Overrides Sub AddRangeItem(newItem As SingleMeasurement)
            Me.Attach(newItem)
            MyBase.AddRangeItem(newItem)
        End Sub

        Public Overrides Sub ClearWithoutNotify()
            Dim oldItems As List(Of SingleMeasurement) = Me.Items.ToList()
            MyBase.ClearWithoutNotify()
            For Each oldItem As SingleMeasurement In oldItems
                Me.Detach(oldItem)
            Next
        End Sub

        Private Sub Attach(ByVal measurement As SingleMeasurement)
            measurement.Parent = Me._parent
            ' Removed first: the deserializer's Add attaches each measurement before OnDeserialized
            ' attaches it again, and each change is forwarded only once.
            RemoveHandler measurement.MeasurementItemCollection.AnyPropertyInAnyMeasurementItemResultChanged, AddressOf Me.OnResultInAnyMeasurementItemChanged
            AddHandler measurement.MeasurementItemCollection.AnyPropertyInAnyMeasurementItemResultChanged, AddressOf Me.OnResultInAnyMeasurementItemChanged
        End Sub

        Private Sub Detach(ByVal measurement As SingleMeasurement)
            measurement.Parent = Nothing
            RemoveHandler measurement.MeasurementItemCollection.AnyPropertyInAnyMeasurementItemResultChanged, AddressOf Me.OnResultInAnyMeasurementItemChanged
        End Sub

        Private Sub OnResultInAnyMeasurementItemChanged(ByVal sender As Object, ByVal e As EventArgs)
            RaiseEvent ResultInAnyMeasurementItemChanged(sender, e)
        End Sub

    End Class

End Namespace
