' Shades the parts of a canvas that lie outside a region of interest spanned by two marker points.
' Two rectangles cover the areas left and right of the region at full height. When horizontal
' markers are in use, two more cover the areas above and below the region, within its horizontal
' span only. All rectangles start hidden and are placed through Canvas attached properties, so
' their layout takes effect only inside a Canvas. SetPosition lays them out from the marker points
' and canvas size; HandleVisibility shows or hides them and refreshes their brushes from the
' RoiAdorner.
Imports System.Collections.ObjectModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Shapes


Namespace Obdedex.MeasurementFramework.Formats
Friend Class RoiShadeBackground

    Private ReadOnly _roiAdorner As RoiAdorner

    Private _backgroundOutOfRoiLeft As Rectangle
    Private _backgroundOutOfRoiRight As Rectangle
    Private _backgroundInRoiTop As Rectangle
    Private _backgroundInRoiBottom As Rectangle

    Private _elements As Collection(Of FrameworkElement)
    Private ReadOnly _useHorizontalRoiMarker As Boolean

    ''' <summary>
    ''' Returns a new read-only view on each call, so callers can read the rectangles but cannot add
    ''' or remove any.
    ''' </summary>
    Public ReadOnly Property Elements() As ReadOnlyCollection(Of FrameworkElement)
        Get
            Return New ReadOnlyCollection(Of FrameworkElement)(_elements)
        End Get
    End Property

    Public Sub New(ByVal roiAdorner As RoiAdorner, ByVal useHorizontalRoiMarker As Boolean)
        _roiAdorner = roiAdorner
        _useHorizontalRoiMarker = useHorizontalRoiMarker
        Create()
    End Sub

    Public ReadOnly Property UseHorizontalRoiMarker() As Boolean
        Get
            Return _useHorizontalRoiMarker
        End Get
    End Property

    Private Sub Create()
        _elements = New Collection(Of FrameworkElement)
        CreateVerticalBackground()
        CreateHorizontal()
    End Sub
    Private Sub CreateVerticalBackground()
        _backgroundOutOfRoiLeft = GetFreshRectangle()
        _backgroundOutOfRoiRight = GetFreshRectangle()

        _elements.Add(_backgroundOutOfRoiLeft)
        _elements.Add(_backgroundOutOfRoiRight)
    End Sub

    Private Sub CreateHorizontal()
        If UseHorizontalRoiMarker Then
            _backgroundInRoiTop = GetFreshRectangle()
            _backgroundInRoiBottom = GetFreshRectangle()

            _elements.Add(_backgroundInRoiTop)
            _elements.Add(_backgroundInRoiBottom)
        End If
    End Sub

    Private Function GetFreshRectangle() As Rectangle
        ' Not hit-testable, so the shading never takes mouse input away from elements beneath it,
        ' such as the markers.
        Return New Rectangle() With {.Fill = _roiAdorner.OutOfRoiBrush, .Visibility = Visibility.Hidden, .IsHitTestVisible = False}
    End Function

    ''' <summary>
    ''' Each axis is sorted separately, so markers may be dragged past each other. For example,
    ''' marker1 (300, 50) and marker2 (100, 200) give left 100, right 300, top 50 and bottom 200. If
    ''' either point has a NaN or infinite coordinate, nothing changes and the previous layout
    ''' stays.
    ''' </summary>
    Public Sub SetPosition(ByVal marker1 As Point, ByVal marker2 As Point, size As Size)
        If IsValidPoint(marker1) AndAlso IsValidPoint(marker2) Then
            If marker1.X < marker2.X Then
                SetXValues(marker1, marker2, size)
            Else
                SetXValues(marker2, marker1, size)
            End If
            If marker1.Y < marker2.Y Then
                SetYValues(marker1, marker2, size)
            Else
                SetYValues(marker2, marker1, size)
            End If
        End If
    End Sub

    ''' <summary>
    ''' With size width 500, left X 100 and right X 300, the left shade covers 0 to 100, the right
    ''' shade starts at 300 with width 200, and the top and bottom strips start at 100 with width
    ''' 200. Negative widths from points outside the canvas are clamped to 0.
    ''' </summary>
    Private Sub SetXValues(ByVal left As Point, ByVal right As Point, size As Size)
        Canvas.SetLeft(_backgroundOutOfRoiLeft, 0)
        _backgroundOutOfRoiLeft.Width = GetIfPositive(left.X)
        Canvas.SetLeft(_backgroundOutOfRoiRight, right.X)
        _backgroundOutOfRoiRight.Width = GetIfPositive(size.Width - right.X)

        If UseHorizontalRoiMarker Then
            Canvas.SetLeft(_backgroundInRoiBottom, left.X)
            _backgroundInRoiBottom.Width = GetIfPositive(right.X - left.X)
            Canvas.SetLeft(_backgroundInRoiTop, left.X)
            _backgroundInRoiTop.Width = GetIfPositive(right.X - left.X)
        End If
    End Sub

    ''' <summary>
    ''' The side shades always take the full height. The top strip runs from 0 to top Y, and the
    ''' bottom strip runs from bottom Y to size.Height, clamped to 0.
    ''' </summary>
    Private Sub SetYValues(ByVal top As Point, ByVal bottom As Point, size As Size)
        Canvas.SetTop(_backgroundOutOfRoiLeft, 0)
        _backgroundOutOfRoiLeft.Height = size.Height
        Canvas.SetTop(_backgroundOutOfRoiRight, 0)
        _backgroundOutOfRoiRight.Height = size.Height

        If UseHorizontalRoiMarker Then
            Canvas.SetTop(_backgroundInRoiTop, 0)
            _backgroundInRoiTop.Height = GetIfPositive(top.Y)
            Canvas.SetTop(_backgroundInRoiBottom, bottom.Y)
            _backgroundInRoiBottom.Height = GetIfPositive(size.Height - bottom.Y)
        End If
    End Sub

    Private Shared Function GetIfPositive(ByVal value As Double) As Double
        Return If(value < 0, 0, value)
    End Function

    ''' <summary>
    ''' Brushes are re-read from the adorner on every call, so a brush change shows only after the
    ''' next call.
    ''' </summary>
    Public Sub HandleVisibility()
        If _roiAdorner.IsRoiPortSet Then
            HandleVisibility(Visibility.Visible)
        Else

            HandleVisibility(Visibility.Hidden)
        End If
        SetColor()
    End Sub
    Private Sub HandleVisibility(ByVal visibility As Visibility)

        For Each element As FrameworkElement In _elements
            element.Visibility = visibility
        Next
    End Sub

    ''' <summary>
    ''' Keeps NaN and infinite coordinates out of Canvas positions and rectangle sizes.
    ''' </summary>
    Private Shared Function IsValidPoint(ByVal p As Point) As Boolean
        If Double.IsNaN(p.X) OrElse Double.IsNaN(p.Y) OrElse Double.IsInfinity(p.X) OrElse Double.IsInfinity(p.Y) Then
            Return False

        End If
        Return True

    End Function
    Private Sub SetColor()
        _backgroundOutOfRoiLeft.Fill = _roiAdorner.OutOfRoiBrush
        _backgroundOutOfRoiRight.Fill = _roiAdorner.OutOfRoiBrush

        If UseHorizontalRoiMarker Then
            _backgroundInRoiBottom.Fill = _roiAdorner.InTimeBrush
            _backgroundInRoiTop.Fill = _roiAdorner.InTimeBrush
        End If

    End Sub
End Class
End Namespace
