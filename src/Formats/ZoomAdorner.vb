' Draws a zoom-selection overlay above the scroll viewer as an adorner and turns the selection
' into zoom calls. Mouse moves, presses and releases go to a ZoomRectangleLogic, always with
' positions relative to the scroll viewer. That logic raises DoRerender, which copies its
' visibility, size and top-left onto the overlay, and DoZoom, which passes its rectangle to
' ZoomByRectangle. The adorner's only visual child is a canvas holding the overlay. It joins the
' adorner layer on Loaded, or on a rendered-waves change after loading, and Detach removes both
' the handlers and the layer entry.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Shapes

Namespace Obdedex.MeasurementFramework.Formats
''' <summary>
''' Represents the zoom window
''' </summary>
Friend Class ZoomAdorner
    Inherits Adorner

    ''' <summary>
    ''' Any Template change rebuilds the overlay, swapping between the default rectangle and a
    ''' templated control.
    ''' </summary>
    Public Shared Sub OnTemplatePropertyChanged(sender As DependencyObject, e As DependencyPropertyChangedEventArgs)
        DirectCast(sender, ZoomAdorner).CreateOverlay()
    End Sub

    Public Shared ReadOnly TemplateProperty As DependencyProperty =
                               DependencyProperty.Register("Template",
                                                           GetType(ControlTemplate),
                                                           GetType(ZoomAdorner),
                                                           New UIPropertyMetadata(Nothing, AddressOf OnTemplatePropertyChanged))

    Public Property Template As ControlTemplate
        Get
            Return CType(GetValue(TemplateProperty), ControlTemplate)
        End Get
        Set(ByVal value As ControlTemplate)
            SetValue(TemplateProperty, value)
        End Set
    End Property

    ' Be sure to override the VisualChildrenCount property.
    Protected Overrides ReadOnly Property VisualChildrenCount As Int32
        Get
            Return 1
        End Get
    End Property

    ' Be sure to override the GetVisualChild method.
    Protected Overrides Function GetVisualChild(index As Int32) As Visual
        ' The canvas is returned for any index, matching the single child counted above.
        Return _canvas
    End Function

    ' Constructor for the ZoomAdorner.
    Public Sub New(scrollViewer As ScrollViewerViewModel)
        MyBase.New(scrollViewer)
        _scrollViewer = scrollViewer
        ' The logic and the canvas must exist before CreateOverlay, which adds the overlay to the
        ' canvas and reads the logic through UpdateOverlay.
        _zoomRectangleLogic = New ZoomRectangleLogic()

        _isAttachedToAdornerLayer = False
        InitCanvas()
        CreateOverlay()
        AddEventHandler()
    End Sub

    Private Sub InitCanvas()
        _canvas = New Canvas()
        ' Adding the canvas to a VisualCollection owned by this adorner makes it the adorner's
        ' visual child.
        Dim visualChildren = New VisualCollection(Me)
        visualChildren.Add(_canvas)
    End Sub

    Private Sub CreateOverlay()
        ' The old overlay and its MouseMove handler are removed first, so one overlay stays on the
        ' canvas and moves are not forwarded twice.
        If _overlay IsNot Nothing Then
            _canvas.Children.Remove(_overlay)
            RemoveHandler _overlay.MouseMove, AddressOf OnMouseMoveInOverlay
        End If
        If Template Is Nothing Then
            _overlay = MakeZoomRect()
        Else
            _overlay = MakeZoomControl()
        End If

        AddHandler _overlay.MouseMove, AddressOf OnMouseMoveInOverlay
        _canvas.Children.Add(_overlay)
        _overlay.Visibility = Visibility.Hidden

        UpdateOverlay()
    End Sub


    ''' <summary>
    ''' A black one-pixel outline in a grid. The 10 by 10 size holds only until UpdateOverlay
    ''' applies the logic's size.
    ''' </summary>
    Private Shared Function MakeZoomRect() As FrameworkElement
        Dim zoomRectangle = New Rectangle With {
            .Stroke = Brushes.Black,
            .StrokeThickness = 1.0
        }
        Dim grid = New Grid With {
            .Width = 10,
            .Height = 10
        }
        grid.Children.Add(zoomRectangle)
        Return grid
    End Function

    Private Function MakeZoomControl() As FrameworkElement
        Return New Control With {
            .Width = 10,
            .Height = 10,
            .Template = Template
        }
    End Function

    Private Sub UpdateOverlay()
        ' The canvas takes the overlay's visibility, so the whole adorner surface hides with the
        ' rectangle.
        _canvas.Visibility = _zoomRectangleLogic.ZoomRectangleVisibility
        _overlay.Visibility = _zoomRectangleLogic.ZoomRectangleVisibility
        _overlay.Width = _zoomRectangleLogic.ZoomRectangleSize.Width
        _overlay.Height = _zoomRectangleLogic.ZoomRectangleSize.Height
        Canvas.SetLeft(_overlay, _zoomRectangleLogic.ZoomRectangleTopLeft.X)
        Canvas.SetTop(_overlay, _zoomRectangleLogic.ZoomRectangleTopLeft.Y)
    End Sub

    Private Sub AddEventHandler()
        AddHandler _scrollViewer.RenderedWavesChanged, AddressOf OnScrollViewerRenderedWavesChanged
        AddHandler _scrollViewer.Loaded, AddressOf OnScrollViewerLoaded
        AddHandler _scrollViewer.MouseMove, AddressOf OnMouseMoveInScrollViewer
        AddHandler _scrollViewer.MouseLeftButtonDown, AddressOf OnMouseLeftButtonDownInScrollViewer
        AddHandler _scrollViewer.MouseLeftButtonUp, AddressOf OnMouseLeftButtonUpInScrollViewer

        ' Releases over the adorner also reach the logic, so a release over the overlay still ends
        ' the drag.
        AddHandler Me.MouseLeftButtonUp, AddressOf OnMouseLeftButtonUpInScrollViewer

        AddHandler _zoomRectangleLogic.DoZoom, AddressOf OnZoomRectangleDoZoomEvent
        AddHandler _zoomRectangleLogic.DoRerender, AddressOf OnZoomRectangleDoRenderEvent
    End Sub

    Private Sub OnScrollViewerRenderedWavesChanged(sender As Object, e As ObjectChangedEventArgs)
        ' Before loading, OnScrollViewerLoaded does the attaching; once attached, later wave
        ' changes do nothing here.
        If Not _scrollViewer.IsLoaded Then Return
        If _isAttachedToAdornerLayer Then Return
        AddToAdornerLayer()
    End Sub

    Private Sub OnScrollViewerLoaded(sender As Object, e As RoutedEventArgs)
        AddToAdornerLayer()
    End Sub

    Private Sub AddToAdornerLayer()
        Dim layer = AdornerLayer.GetAdornerLayer(_scrollViewer)

        If layer Is Nothing Then
            Throw New NotSupportedException("No Adorner Layer is available.")
        Else
            ' The layer is the adorner's visual parent, not its logical Parent, so VisualParent
            ' keeps the adorner from being added to the layer twice.
            If VisualParent Is Nothing Then
                Call layer.Add(Me)
                _isAttachedToAdornerLayer = True
            End If
        End If
    End Sub

    Private Sub OnMouseMoveInScrollViewer(sender As Object, e As MouseEventArgs)
        _zoomRectangleLogic.MouseMove(e, e.GetPosition(_scrollViewer))
    End Sub

    Private Sub OnMouseMoveInOverlay(sender As Object, e As MouseEventArgs)
        ' Positions are taken against the scroll viewer, as in the scroll viewer's own handler, so
        ' the logic sees one coordinate system.
        _zoomRectangleLogic.MouseMove(e, e.GetPosition(_scrollViewer))
    End Sub

    Private Sub OnMouseLeftButtonDownInScrollViewer(sender As Object, e As MouseButtonEventArgs)
        _zoomRectangleLogic.MouseButtonDown(e, e.GetPosition(_scrollViewer))
        ' Capture keeps moves and the release coming from the scroll viewer while a drag leaves
        ' its bounds; the release handler frees it.
        _scrollViewer.CaptureMouse()
    End Sub

    Private Sub OnMouseLeftButtonUpInScrollViewer(sender As Object, e As MouseButtonEventArgs)
        _zoomRectangleLogic.MouseButtonUp(e, e.GetPosition(_scrollViewer))
        _scrollViewer.ReleaseMouseCapture()
    End Sub

    Private Sub OnZoomRectangleDoZoomEvent(sender As Object, e As System.EventArgs)
        _scrollViewer.ZoomByRectangle(New Rect(_zoomRectangleLogic.ZoomRectangleTopLeft, _zoomRectangleLogic.ZoomRectangleSize))
    End Sub

    Private Sub OnZoomRectangleDoRenderEvent(sender As Object, e As System.EventArgs)
        UpdateOverlay()
    End Sub

    ''' <summary>
    ''' Nothing re-attaches the adorner afterwards, because the handlers that call AddToAdornerLayer
    ''' are removed first.
    ''' </summary>
    Public Sub Detach()
        RemoveEventHandler()
        RemoveFromAdornerLayer()
    End Sub

    Private Sub RemoveEventHandler()
        RemoveHandler _scrollViewer.RenderedWavesChanged, AddressOf OnScrollViewerRenderedWavesChanged
        RemoveHandler _scrollViewer.Loaded, AddressOf OnScrollViewerLoaded
        RemoveHandler _scrollViewer.MouseMove, AddressOf OnMouseMoveInScrollViewer
        RemoveHandler _scrollViewer.MouseLeftButtonDown, AddressOf OnMouseLeftButtonDownInScrollViewer
        RemoveHandler _scrollViewer.MouseLeftButtonUp, AddressOf OnMouseLeftButtonUpInScrollViewer

        RemoveHandler _zoomRectangleLogic.DoZoom, AddressOf OnZoomRectangleDoZoomEvent
        RemoveHandler _zoomRectangleLogic.DoRerender, AddressOf OnZoomRectangleDoRenderEvent

        RemoveHandler _overlay.MouseMove, AddressOf OnMouseMoveInOverlay

        RemoveHandler Me.MouseLeftButtonUp, AddressOf OnMouseLeftButtonUpInScrollViewer
    End Sub

    Private Sub RemoveFromAdornerLayer()
        AdornerLayer.GetAdornerLayer(_scrollViewer).Remove(Me)
        _isAttachedToAdornerLayer = False
    End Sub

    ' Places the single child element, the canvas.
    Protected Overrides Function ArrangeOverride(finalSize As Size) As Size
        ' Inflate grows the rectangle by _boundary on every side, so a 200 by 100 element with a 5
        ' by 5 boundary gives a rectangle at (-5, -5) sized 210 by 110.
        Dim targetRect = New Rect(AdornedElement.RenderSize)
        targetRect.Inflate(_boundary)
        _canvas.Arrange(targetRect)
        Return finalSize
    End Function

    Protected Overrides Function MeasureOverride(constraint As Size) As Size
        ' The adorner asks for whatever size the canvas wants under the given constraint.
        _canvas.Measure(constraint)
        Return _canvas.DesiredSize
    End Function

    Private ReadOnly _scrollViewer As ScrollViewerViewModel

    Private _zoomRectangleLogic As ZoomRectangleLogic


    Private _canvas As Canvas

    ''' <summary>
    ''' The ZoomImage represent the Zoom Window
    ''' </summary>
    Private _overlay As FrameworkElement

    ''' <summary>
    ''' Set the boundary for the Zoom Window
    ''' </summary>
    Private _boundary As Size

    ''' <summary>
    ''' Set on attach and cleared on removal; the rendered-waves handler reads it to skip attaching
    ''' again.
    ''' </summary>
    Private _isAttachedToAdornerLayer As Boolean

End Class
End Namespace
