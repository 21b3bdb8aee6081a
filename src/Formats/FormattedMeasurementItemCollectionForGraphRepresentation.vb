Imports System.Collections.ObjectModel
Imports System.Globalization
Imports System.Linq
Imports System.Windows
Imports Obdedex.MeasurementFramework.Formats.Rendering
Imports Obdedex.MeasurementFramework.Measurement
Imports Obdedex.MeasurementFramework.Units
Imports Obdedex.MeasurementFramework.Values

Namespace Obdedex.MeasurementFramework.Formats
    ''' <summary>
    ''' The measurement items of a graph, each formatted as a graph item and rendered into the
    ''' parent element. Items whose format supports a graph representation are split into view
    ''' groups by unit (<see cref="SplitInViewGroups"/>); every group gets one
    ''' <see cref="ViewGroupData"/> spanning its data, which all graph items of the group share.
    ''' </summary>
    Public Class FormattedMeasurementItemCollectionForGraphRepresentation
        Implements IDisposable

        ''' <summary>
        ''' Occurs when the view port of any group has changed (zoom, move, reset), so whatever
        ''' is placed over the graph in pixel positions has to be placed again.
        ''' </summary>
        Public Event RedrawNeeded As EventHandler

        Private ReadOnly _items As New List(Of FormattedMeasurementItemForGraphRepresentation)
        Private ReadOnly _viewGroups As New List(Of ViewGroupData)
        Private ReadOnly _globalViewPortData As GlobalViewPortData
        Private ReadOnly _parentElement As FrameworkElement
        Private _isDisposed As Boolean

        ''' <summary>
        ''' Formats the items and starts rendering them into the parent element.
        ''' </summary>
        ''' <param name="formats">Gives the format of each item through its format dictionary.</param>
        ''' <param name="items">The items to show; those whose format has no graph representation are left out.</param>
        ''' <param name="culture">The culture of the formatted items.</param>
        ''' <param name="parentElement">The element the graphs are rendered into; its size is the render size.</param>
        Public Sub New(formats As FormatCollection, items As MeasurementItemCollection, culture As CultureInfo, parentElement As FrameworkElement)
            Me._parentElement = parentElement

            Dim graphItems As New MeasurementItemCollection()
            For Each item In items
                If formats.FormatDictionary(item).SupportsGraphRepresentation Then
                    graphItems.AddOrSet(item)
                End If
            Next

            ' Every group is drawn on the one time axis of the global view port.
            Dim minTime, maxTime As Double
            GetTimeSpan(graphItems, minTime, maxTime)
            For Each group In New SplitInViewGroups(graphItems).GetGroups()
                Dim viewGroupData As ViewGroupData = CreateViewGroupData(group, minTime, maxTime)
                AddHandler viewGroupData.ViewPortChanged, AddressOf OnViewPortChanged
                Me._viewGroups.Add(viewGroupData)

                For Each item In group
                    Me._items.Add(formats.FormatDictionary(item).FormatToGraphRepresentation(item, culture, viewGroupData))
                Next
                group.Clear()
            Next
            ' Item collections subscribe to their items; clearing the temporary ones unsubscribes them.
            graphItems.Clear()

            Me._globalViewPortData = New GlobalViewPortData(Me._viewGroups)

            If Me._parentElement IsNot Nothing Then
                AddHandler Me._parentElement.SizeChanged, AddressOf OnParentElementSizeChanged
            End If
            Me.BeginRender()
        End Sub

        ''' <summary>
        ''' Gets the graph items, group by group.
        ''' </summary>
        Public ReadOnly Property Items As ReadOnlyCollection(Of FormattedMeasurementItemForGraphRepresentation)
            Get
                Return Me._items.AsReadOnly()
            End Get
        End Property

        ''' <summary>
        ''' Gets the view port of each group. Zooming a graph sets all of them.
        ''' </summary>
        Public ReadOnly Property ViewGroups As ReadOnlyCollection(Of ViewGroupData)
            Get
                Return Me._viewGroups.AsReadOnly()
            End Get
        End Property

        ''' <summary>
        ''' Gets the visible range and the data extent over all groups.
        ''' </summary>
        Public ReadOnly Property GlobalViewPortData As GlobalViewPortData
            Get
                Return Me._globalViewPortData
            End Get
        End Property

        ''' <summary>
        ''' Gets the time under a point of the parent element (only its X counts).
        ''' </summary>
        Public Function GetTimeByPointInViewPort(p As Point) As Double
            Return New DipNormalizer(Me._globalViewPortData).GetTimePoint(p.X, Me._parentElement.ActualWidth)
        End Function

        ''' <summary>
        ''' Gets, for every graph item in order, a new item holding its value at the given time
        ''' (see <see cref="FormattedMeasurementItemForGraphRepresentation.GetMeasurementValue"/>).
        ''' </summary>
        Public Function GetValuesByTime(time As Double) As IEnumerable(Of MeasurementItem)
            Return Me._items.Select(Function(i) i.GetMeasurementValue(time)).ToList()
        End Function

        ''' <summary>
        ''' The times of the data of all graph items (waves and other data over time, time
        ''' intervals); without such data the span is 0 to 0.
        ''' </summary>
        Private Shared Sub GetTimeSpan(allItems As MeasurementItemCollection, ByRef minTime As Double, ByRef maxTime As Double)
            minTime = Double.PositiveInfinity
            maxTime = Double.NegativeInfinity
            For Each item In allItems
                Dim dataOverTime = TryCast(item.Result.Data, DataOverTime)
                If dataOverTime IsNot Nothing Then
                    Include(minTime, maxTime, dataOverTime.StartTime)
                    Include(minTime, maxTime, dataOverTime.EndTime)
                End If

                Dim timeInterval = TryCast(item.Result.Data, TimeIntervalData)
                If timeInterval IsNot Nothing Then
                    Include(minTime, maxTime, timeInterval.StartTimeInSeconds)
                    Include(minTime, maxTime, timeInterval.StopTimeInSeconds)
                End If
            Next

            If minTime > maxTime Then
                minTime = 0
                maxTime = 0
            End If
        End Sub

        ''' <summary>
        ''' The view port spans the values of the group's data and the given time span of all
        ''' graph items; a value axis without data spans 0 to 0. Negative values are shown only
        ''' when the data has some. The unit is that of the group.
        ''' </summary>
        Private Shared Function CreateViewGroupData(group As MeasurementItemCollection, minTime As Double, maxTime As Double) As ViewGroupData
            Dim minValue As Double = Double.PositiveInfinity
            Dim maxValue As Double = Double.NegativeInfinity
            Dim unit As AtomUnit = StandardUnits.Empty

            For Each item In group
                Dim unitValue = TryCast(item.Result, IHaveAUnit)
                If unitValue IsNot Nothing AndAlso unitValue.Unit IsNot Nothing Then
                    unit = unitValue.Unit
                End If

                Dim dataOverTime = TryCast(item.Result.Data, DataOverTime)
                If dataOverTime IsNot Nothing Then
                    Include(minValue, maxValue, dataOverTime.MinValue)
                    Include(minValue, maxValue, dataOverTime.MaxValue)
                End If
            Next

            If minValue > maxValue Then
                minValue = 0
                maxValue = 0
            End If

            Dim result As New ViewGroupData(minTime, maxTime, minValue, maxValue) With {
                .Unit = unit
            }
            If minValue < 0 Then
                result.HandleNegativeValuesToo = True
            End If
            Return result
        End Function

        ''' <summary>
        ''' Widens min..max to include the value; NaN and infinite values are ignored.
        ''' </summary>
        Private Shared Sub Include(ByRef min As Double, ByRef max As Double, value As Double)
            If Double.IsNaN(value) OrElse Double.IsInfinity(value) Then
                Return
            End If
            If value < min Then min = value
            If value > max Then max = value
        End Sub

        Private Sub BeginRender()
            For Each item In Me._items
                item.BeginRender(Me._parentElement)
            Next
        End Sub

        Private Sub OnParentElementSizeChanged(sender As Object, e As SizeChangedEventArgs)
            Me.BeginRender()
        End Sub

        Private Sub OnViewPortChanged(sender As Object, e As EventArgs)
            RaiseEvent RedrawNeeded(Me, EventArgs.Empty)
        End Sub

        Protected Overridable Sub Dispose(disposing As Boolean)
            If Me._isDisposed Then
                Return
            End If

            If disposing Then
                If Me._parentElement IsNot Nothing Then
                    RemoveHandler Me._parentElement.SizeChanged, AddressOf OnParentElementSizeChanged
                End If
                For Each viewGroupData In Me._viewGroups
                    RemoveHandler viewGroupData.ViewPortChanged, AddressOf OnViewPortChanged
                Next
                For Each item In Me._items
                    item.Dispose()
                Next
            End If
            Me._isDisposed = True
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
    End Class
End Namespace
