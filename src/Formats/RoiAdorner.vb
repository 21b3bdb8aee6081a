Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Media

Namespace Obdedex.MeasurementFramework.Formats
    ''' <summary>
    ''' Draws the ROI over a ScrollViewerViewModel: two markers built from Template, which can be
    ''' dragged, and the shading outside the ROI. It owns the RoiLogic that keeps the markers and
    ''' computes the ROI values, and publishes those values and IsRoiPortSet in its dependency
    ''' properties, which RoiBehavior binds two-way. RoiPortWasReset is raised whenever the ROI
    ''' values have been updated or the ROI has been cleared.
    ''' </summary>
    Friend Class RoiAdorner
        Inherits Adorner
        Implements IDisposable

        Public Event RoiPortWasReset As EventHandler

#Region "Dependency properties"

        ''' <summary>
        ''' The template of both markers. Its parts are found by the names in DragDropRoiMarkers;
        ''' a part named RoiHorizontalHandler also shades above and below the ROI.
        ''' </summary>
        Public Shared ReadOnly TemplateProperty As DependencyProperty =
            DependencyProperty.Register("Template", GetType(ControlTemplate), GetType(RoiAdorner),
                                        New UIPropertyMetadata(Nothing, New PropertyChangedCallback(AddressOf OnTemplateChanged)))

        Public Shared ReadOnly IsRoiPortSetProperty As DependencyProperty =
            DependencyProperty.Register("IsRoiPortSet", GetType(Boolean), GetType(RoiAdorner), New UIPropertyMetadata(False))

        Public Shared ReadOnly InTimeBrushProperty As DependencyProperty =
            DependencyProperty.Register("InTimeBrush", GetType(Brush), GetType(RoiAdorner),
                                        New UIPropertyMetadata(Nothing, New PropertyChangedCallback(AddressOf OnBrushChanged)))

        Public Shared ReadOnly OutOfRoiBrushProperty As DependencyProperty =
            DependencyProperty.Register("OutOfRoiBrush", GetType(Brush), GetType(RoiAdorner),
                                        New UIPropertyMetadata(Nothing, New PropertyChangedCallback(AddressOf OnBrushChanged)))

        Public Shared ReadOnly TimeItemsProperty As DependencyProperty = RegisterItems("TimeItems")
        Public Shared ReadOnly IntegralItemsProperty As DependencyProperty = RegisterItems("IntegralItems")
        Public Shared ReadOnly AverageItemsProperty As DependencyProperty = RegisterItems("AverageItems")
        Public Shared ReadOnly ValueItemsMaxTimeProperty As DependencyProperty = RegisterItems("ValueItemsMaxTime")
        Public Shared ReadOnly ValueItemsMinTimeProperty As DependencyProperty = RegisterItems("ValueItemsMinTime")
        Public Shared ReadOnly ValueMaxItemsProperty As DependencyProperty = RegisterItems("ValueMaxItems")
        Public Shared ReadOnly ValueMinItemsProperty As DependencyProperty = RegisterItems("ValueMinItems")
        Public Shared ReadOnly AveragePeakItemsProperty As DependencyProperty = RegisterItems("AveragePeakItems")
        Public Shared ReadOnly AverageKvPeakItemsProperty As DependencyProperty = RegisterItems("AverageKvPeakItems")
        Public Shared ReadOnly PulseItemsProperty As DependencyProperty = RegisterItems("PulseItems")

        Private Shared Function RegisterItems(name As String) As DependencyProperty
            Return DependencyProperty.Register(name, GetType(ReadOnlyObservableCollection(Of FormattedMeasurementItemForStringRepresentation)),
                                               GetType(RoiAdorner), New UIPropertyMetadata(Nothing))
        End Function

        Public ReadOnly Property Template As ControlTemplate
            Get
                Return CType(GetValue(TemplateProperty), ControlTemplate)
            End Get
        End Property

        Public ReadOnly Property IsRoiPortSet As Boolean
            Get
                Return CBool(GetValue(IsRoiPortSetProperty))
            End Get
        End Property

        Public ReadOnly Property InTimeBrush As Brush
            Get
                Return CType(GetValue(InTimeBrushProperty), Brush)
            End Get
        End Property

        Public ReadOnly Property OutOfRoiBrush As Brush
            Get
                Return CType(GetValue(OutOfRoiBrushProperty), Brush)
            End Get
        End Property

        Private Shared Sub OnTemplateChanged(sender As DependencyObject, e As DependencyPropertyChangedEventArgs)
            DirectCast(sender, RoiAdorner).CreateMarkers()
        End Sub

        Private Shared Sub OnBrushChanged(sender As DependencyObject, e As DependencyPropertyChangedEventArgs)
            DirectCast(sender, RoiAdorner)._shade.HandleVisibility()
        End Sub

#End Region

        Private ReadOnly _scrollViewer As ScrollViewerViewModel
        Private ReadOnly _roiLogic As RoiLogic
        Private ReadOnly _canvas As Canvas
        Private ReadOnly _dragDropRoiMarkers As DragDropRoiMarkers
        Private _shade As RoiShadeBackground
        Private _marker1 As FrameworkElement
        Private _marker2 As FrameworkElement
        Private _marker1Position As Point
        Private _marker2Position As Point
        Private _isDisposed As Boolean

        Public Sub New(scrollViewer As ScrollViewerViewModel)
            MyBase.New(scrollViewer)
            _scrollViewer = scrollViewer
            ' Markers of a zoomed-in ROI may lie outside the scroll viewer.
            IsClipEnabled = True

            _canvas = New Canvas()
            AddVisualChild(_canvas)

            _roiLogic = New RoiLogic(scrollViewer)
            _dragDropRoiMarkers = New DragDropRoiMarkers(scrollViewer)
            ' Unset markers give the parking point outside the view.
            _marker1Position = _roiLogic.FirstRoiMarker.PositionInDip
            _marker2Position = _roiLogic.SecondRoiMarker.PositionInDip

            CreateMarkers()
            AddEventHandler()

            ' Later loads and new waves are handled by the scroll viewer's events.
            If _scrollViewer.IsLoaded Then
                AddToAdornerLayer()
            End If
        End Sub

        Public ReadOnly Property RoiLogic As RoiLogic
            Get
                Return _roiLogic
            End Get
        End Property

#Region "Visual tree"

        Protected Overrides ReadOnly Property VisualChildrenCount As Integer
            Get
                Return 1
            End Get
        End Property

        Protected Overrides Function GetVisualChild(index As Integer) As Visual
            Return _canvas
        End Function

        ''' <summary>
        ''' The adorner covers the scroll viewer, so canvas coordinates are scroll viewer DIP.
        ''' </summary>
        Protected Overrides Function MeasureOverride(constraint As Size) As Size
            _canvas.Measure(AdornedElement.RenderSize)
            Return AdornedElement.RenderSize
        End Function

        Protected Overrides Function ArrangeOverride(finalSize As Size) As Size
            _canvas.Arrange(New Rect(AdornedElement.RenderSize))
            Return finalSize
        End Function

        Private Sub AddToAdornerLayer()
            Dim layer = AdornerLayer.GetAdornerLayer(_scrollViewer)
            ' Without an adorner layer (not yet in a visual tree) the next Loaded tries again.
            If layer IsNot Nothing AndAlso VisualTreeHelper.GetParent(Me) Is Nothing Then
                layer.Add(Me)
            End If
        End Sub

        Private Sub RemoveFromAdornerLayer()
            Dim layer = AdornerLayer.GetAdornerLayer(_scrollViewer)
            If layer IsNot Nothing AndAlso VisualTreeHelper.GetParent(Me) Is layer Then
                layer.Remove(Me)
            End If
        End Sub

#End Region

#Region "Markers and shading"

        ''' <summary>
        ''' Builds both markers anew from Template (none without a template), registers them for
        ''' dragging, rebuilds the shading beneath them and places everything.
        ''' </summary>
        Private Sub CreateMarkers()
            _dragDropRoiMarkers.DeregisterAllMarker()
            _canvas.Children.Clear()
            _marker1 = Nothing
            _marker2 = Nothing

            If Template IsNot Nothing Then
                _marker1 = CreateMarker()
                _marker2 = CreateMarker()
                _dragDropRoiMarkers.RegisterMarkers(_marker1, _marker2)
            End If

            Dim useHorizontalRoiMarker = _marker1 IsNot Nothing AndAlso
                FindChildInVisualTree.FindChild(Of FrameworkElement)(_marker1, DragDropRoiMarkers.UiElementNameRoiHorizontalHandler) IsNot Nothing
            _shade = New RoiShadeBackground(Me, useHorizontalRoiMarker)
            ' The shading goes below the markers, so it never covers them.
            For i As Integer = 0 To _shade.Elements.Count - 1
                _canvas.Children.Insert(i, _shade.Elements(i))
            Next

            PlaceMarker(_marker1, _marker1Position)
            PlaceMarker(_marker2, _marker2Position)
            UpdateShading()
        End Sub

        ''' <summary>
        ''' The template is applied at once, so its named parts can be found for dragging.
        ''' </summary>
        Private Function CreateMarker() As FrameworkElement
            Dim marker As New Control With {.Template = Template}
            _canvas.Children.Add(marker)
            marker.ApplyTemplate()
            Return marker
        End Function

        ''' <summary>
        ''' Centres the marker on the position (DragDropRoiMarkers reads the centre the same way).
        ''' A marker without a valid position is hidden.
        ''' </summary>
        Private Shared Sub PlaceMarker(marker As FrameworkElement, position As Point)
            If marker Is Nothing Then Return

            If Double.IsNaN(position.X) OrElse Double.IsNaN(position.Y) OrElse
               Double.IsInfinity(position.X) OrElse Double.IsInfinity(position.Y) Then
                marker.Visibility = Visibility.Hidden
                Return
            End If

            marker.Visibility = Visibility.Visible
            marker.Measure(New Size(Double.PositiveInfinity, Double.PositiveInfinity))
            Canvas.SetLeft(marker, position.X - marker.DesiredSize.Width / 2)
            Canvas.SetTop(marker, position.Y - marker.DesiredSize.Height / 2)
        End Sub

        Private Sub UpdateShading()
            _shade.SetPosition(_marker1Position, _marker2Position, _scrollViewer.RenderSize)
            _shade.HandleVisibility()
        End Sub

#End Region

#Region "Event handlers"

        Private Sub AddEventHandler()
            AddHandler _roiLogic.SetRoiMarker1, AddressOf OnSetRoiMarker1
            AddHandler _roiLogic.SetRoiMarker2, AddressOf OnSetRoiMarker2
            AddHandler _roiLogic.RoiValuesUpdated, AddressOf OnRoiValuesUpdated
            AddHandler _roiLogic.RoiPortIsActiveChanged, AddressOf OnRoiPortIsActiveChanged

            AddHandler _dragDropRoiMarkers.PositionElement, AddressOf OnMarkerMoving
            AddHandler _dragDropRoiMarkers.MovingFinished, AddressOf OnMarkerMoved

            AddHandler _scrollViewer.Loaded, AddressOf OnScrollViewerLoaded
            AddHandler _scrollViewer.RenderedWavesChanged, AddressOf OnScrollViewerRenderedWavesChanged
        End Sub

        Private Sub RemoveEventHandler()
            RemoveHandler _roiLogic.SetRoiMarker1, AddressOf OnSetRoiMarker1
            RemoveHandler _roiLogic.SetRoiMarker2, AddressOf OnSetRoiMarker2
            RemoveHandler _roiLogic.RoiValuesUpdated, AddressOf OnRoiValuesUpdated
            RemoveHandler _roiLogic.RoiPortIsActiveChanged, AddressOf OnRoiPortIsActiveChanged

            RemoveHandler _dragDropRoiMarkers.PositionElement, AddressOf OnMarkerMoving
            RemoveHandler _dragDropRoiMarkers.MovingFinished, AddressOf OnMarkerMoved

            RemoveHandler _scrollViewer.Loaded, AddressOf OnScrollViewerLoaded
            RemoveHandler _scrollViewer.RenderedWavesChanged, AddressOf OnScrollViewerRenderedWavesChanged
        End Sub

        Private Sub OnSetRoiMarker1(sender As Object, e As PositionEventArgs)
            _marker1Position = e.Position
            PlaceMarker(_marker1, _marker1Position)
            UpdateShading()
        End Sub

        Private Sub OnSetRoiMarker2(sender As Object, e As PositionEventArgs)
            _marker2Position = e.Position
            PlaceMarker(_marker2, _marker2Position)
            UpdateShading()
        End Sub

        ''' <summary>
        ''' The values are published before the reset is announced, so RoiBehavior already reads
        ''' the new time items. The ROI flags are set before the values are updated, so
        ''' IsRoiPortSet is current here too.
        ''' </summary>
        Private Sub OnRoiValuesUpdated(sender As Object, e As EventArgs)
            SetCurrentValue(IsRoiPortSetProperty, _roiLogic.IsRoiPortSet)
            PublishRoiValues()
            _shade.HandleVisibility()
            RaiseEvent RoiPortWasReset(Me, EventArgs.Empty)
        End Sub

        ''' <summary>
        ''' Clearing updates no values, so the emptied values are announced here.
        ''' </summary>
        Private Sub OnRoiPortIsActiveChanged(sender As Object, e As EventArgs)
            SetCurrentValue(IsRoiPortSetProperty, _roiLogic.IsRoiPortSet)
            _shade.HandleVisibility()
            If Not _roiLogic.IsRoiPortSet Then
                PublishRoiValues()
                RaiseEvent RoiPortWasReset(Me, EventArgs.Empty)
            End If
        End Sub

        ''' <summary>
        ''' While dragging only the drawing follows the mouse; the ROI changes on release.
        ''' </summary>
        Private Sub OnMarkerMoving(sender As Object, e As PositionEventArgs)
            If sender Is _marker1 Then
                _marker1Position = e.Position
                PlaceMarker(_marker1, _marker1Position)
            ElseIf sender Is _marker2 Then
                _marker2Position = e.Position
                PlaceMarker(_marker2, _marker2Position)
            End If
            UpdateShading()
        End Sub

        Private Sub OnMarkerMoved(sender As Object, e As PositionEventArgs)
            If sender Is _marker1 Then
                _roiLogic.SetFirstRoiMarker(e.Position)
            ElseIf sender Is _marker2 Then
                _roiLogic.SetSecondRoiMarker(e.Position)
            End If
        End Sub

        Private Sub OnScrollViewerLoaded(sender As Object, e As RoutedEventArgs)
            AddToAdornerLayer()
        End Sub

        Private Sub OnScrollViewerRenderedWavesChanged(sender As Object, e As ObjectChangedEventArgs)
            If _scrollViewer.IsLoaded Then
                AddToAdornerLayer()
            End If
        End Sub

#End Region

        ''' <summary>
        ''' Each value property gets the calculator's live view of its collection. The bindings
        ''' pass them on to RoiBehavior.
        ''' </summary>
        Private Sub PublishRoiValues()
            Dim roiValues = _roiLogic.RoiValues
            SetCurrentValue(TimeItemsProperty, roiValues.TimeItems)
            SetCurrentValue(IntegralItemsProperty, roiValues.IntegralItems)
            SetCurrentValue(AverageItemsProperty, roiValues.AverageItems)
            SetCurrentValue(ValueItemsMaxTimeProperty, roiValues.ValueItemsMaxTime)
            SetCurrentValue(ValueItemsMinTimeProperty, roiValues.ValueItemsMinTime)
            SetCurrentValue(ValueMaxItemsProperty, roiValues.ValueMaxItems)
            SetCurrentValue(ValueMinItemsProperty, roiValues.ValueMinItems)
            SetCurrentValue(AveragePeakItemsProperty, roiValues.AveragePeakItems)
            SetCurrentValue(AverageKvPeakItemsProperty, roiValues.AverageKvPeakItems)
            SetCurrentValue(PulseItemsProperty, roiValues.PulseItems)
        End Sub

        ''' <summary>
        ''' Takes the adorner off the scroll viewer and ends dragging and event handling. The
        ''' RoiLogic is kept until Dispose.
        ''' </summary>
        Public Sub Detach()
            RemoveEventHandler()
            _dragDropRoiMarkers.DeregisterAllMarker()
            RemoveFromAdornerLayer()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If _isDisposed Then Return
            _roiLogic.Dispose()
            _isDisposed = True
        End Sub

    End Class
End Namespace
