Imports System.Windows
Imports System.Windows.Input

Namespace Obdedex.MeasurementFramework.Formats
    ''' <summary>
    ''' Tracks the rectangle the user drags with the left mouse button. All points are in DIP of
    ''' the scroll viewer. While dragging, the rectangle is visible and every change raises
    ''' DoRerender. On release it is hidden again (DoRerender) and, when it is at least the system
    ''' drag distance wide and high, DoZoom asks to zoom to ZoomRectangleTopLeft and
    ''' ZoomRectangleSize, which keep the last rectangle.
    ''' </summary>
    Friend Class ZoomRectangleLogic

        Public Event DoZoom As EventHandler
        Public Event DoRerender As EventHandler

        Private _isDragging As Boolean
        Private _startPoint As Point
        Private _zoomRectangleVisibility As Visibility = Visibility.Hidden
        Private _zoomRectangleSize As New Size(0, 0)
        Private _zoomRectangleTopLeft As Point

        Public ReadOnly Property ZoomRectangleVisibility As Visibility
            Get
                Return _zoomRectangleVisibility
            End Get
        End Property

        Public ReadOnly Property ZoomRectangleSize As Size
            Get
                Return _zoomRectangleSize
            End Get
        End Property

        Public ReadOnly Property ZoomRectangleTopLeft As Point
            Get
                Return _zoomRectangleTopLeft
            End Get
        End Property

        ''' <summary>
        ''' A press of the left button starts a new rectangle at the point. It stays hidden until
        ''' the mouse moves.
        ''' </summary>
        Public Sub MouseButtonDown(e As MouseButtonEventArgs, p As Point)
            _isDragging = True
            _startPoint = p
            SetRectangle(p)
        End Sub

        ''' <summary>
        ''' Stretches the rectangle from the start point to the mouse.
        ''' </summary>
        Public Sub MouseMove(e As MouseEventArgs, p As Point)
            If Not _isDragging Then Return

            SetRectangle(p)
            _zoomRectangleVisibility = Visibility.Visible
            RaiseEvent DoRerender(Me, EventArgs.Empty)
        End Sub

        Public Sub MouseButtonUp(e As MouseButtonEventArgs, p As Point)
            If Not _isDragging Then Return

            SetRectangle(p)
            EndDrag()

            If _zoomRectangleSize.Width >= SystemParameters.MinimumHorizontalDragDistance AndAlso
               _zoomRectangleSize.Height >= SystemParameters.MinimumVerticalDragDistance Then
                RaiseEvent DoZoom(Me, EventArgs.Empty)
            End If
        End Sub

        Private Sub EndDrag()
            _isDragging = False
            _zoomRectangleVisibility = Visibility.Hidden
            RaiseEvent DoRerender(Me, EventArgs.Empty)
        End Sub

        ''' <summary>
        ''' The rectangle spans the start point and p in whatever direction the mouse went.
        ''' </summary>
        Private Sub SetRectangle(p As Point)
            Dim rect As New Rect(_startPoint, p)
            _zoomRectangleTopLeft = rect.TopLeft
            _zoomRectangleSize = rect.Size
        End Sub

    End Class
End Namespace
