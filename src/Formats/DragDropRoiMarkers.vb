' Lets the user drag ROI markers with the mouse, but leaves the actual moving of elements to
' whoever handles the events. RegisterMarkers searches each marker for up to three named children
' (the body, a horizontal handler and a vertical handler), maps each child back to its marker and
' attaches mouse handlers. On mouse enter the cursor changes to match the child. A left button
' press captures the mouse and starts a drag. Each move during the drag computes a constrained
' position relative to the parent element and raises PositionElement. Button up releases capture
' and raises MovingFinished only if the mouse actually moved.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports Obdedex.LogWrapper
Imports Obdedex.MeasurementFramework.Common
Imports Obdedex.MeasurementFramework.Formats

Namespace Obdedex.MeasurementFramework.Formats
Public Class DragDropRoiMarkers

    ''' <summary>
    ''' These names are the contract with the marker templates: children are found by these names
    ''' and events are dispatched on them, so a handled element with any other name throws
    ''' NotSupportedException.
    ''' </summary>
    Public Const UiElementNameRoiMarker As String = "RoiMarker"
    Public Const UiElementNameRoiHorizontalHandler As String = "RoiHorizontalHandler"
    Public Const UiElementNameRoiVerticalHandler As String = "RoiVerticalHandler"


    ''' <summary>
    ''' Raised on every mouse move during a drag, with the owning marker as sender rather than the
    ''' child that was hit.
    ''' </summary>
    Public Event PositionElement As EventHandler(Of PositionEventArgs)
    ''' <summary>
    ''' Raised once per drag on button up, carrying the last position computed by OnMouseMoveSelect.
    ''' </summary>
    Public Event MovingFinished As EventHandler(Of PositionEventArgs)

    Private _marker As FrameworkElement()

    ''' <summary>
    ''' Each delegate is created once and kept, so RemoveHandler in DeregisterAllMarker detaches the
    ''' same instances that AddHandler attached.
    ''' </summary>
    Private ReadOnly _onMouseEnter As MouseEventHandler = AddressOf OnMouseEnter
    Private ReadOnly _onMouseLeave As MouseEventHandler = AddressOf OnMouseLeave
    Private ReadOnly _onMouseDown As MouseButtonEventHandler = AddressOf OnMouseDown
    Private ReadOnly _onMouseUp As MouseButtonEventHandler = AddressOf OnMouseUp
    Private ReadOnly _onMouseMove As MouseEventHandler = AddressOf OnMouseMove
    Private _dragDropModeOn As Boolean
    Private ReadOnly _parentElement As UIElement
    ''' <summary>
    ''' Maps each body or handler child to the marker containing it, so events from any child are
    ''' reported for the whole marker.
    ''' </summary>
    Private ReadOnly _singleElementToMarkerDictionary As New Dictionary(Of FrameworkElement, FrameworkElement)

    Private _lastPosition As Point
    ''' <summary>
    ''' Tells a drag from a plain click; it is cleared on button down and set by the first move.
    ''' </summary>
    Private _mouseHasMoved As Boolean

    Public Sub New(ByVal parentElement As UIElement)
        _parentElement = parentElement
    End Sub
    ''' <summary>
    ''' Clears earlier registrations first, so a second call replaces the set rather than extending
    ''' it; passing the same marker twice makes Dictionary.Add throw on the duplicate child.
    ''' </summary>
    Public Sub RegisterMarkers(ByVal ParamArray marker As FrameworkElement())
        DeregisterAllMarker()
        _marker = marker

        For Each roiMarker In marker
            For Each singleElement In SplitInSingleElements(roiMarker)
                _singleElementToMarkerDictionary.Add(singleElement, roiMarker)
                AddEventHandler(singleElement)
            Next
        Next
    End Sub
    Private Sub AddEventHandler(marker As FrameworkElement)
        AddHandler marker.MouseLeave, _onMouseLeave
        AddHandler marker.MouseEnter, _onMouseEnter
        AddHandler marker.MouseLeftButtonDown, _onMouseDown
        AddHandler marker.MouseLeftButtonUp, _onMouseUp
        AddHandler marker.MouseMove, _onMouseMove
    End Sub

    ''' <summary>
    ''' Does nothing before the first RegisterMarkers call; _marker itself is left as it was.
    ''' </summary>
    Public Sub DeregisterAllMarker()
        If _marker IsNot Nothing Then
            For Each marker In _singleElementToMarkerDictionary.Keys
                RemoveHandler marker.MouseLeave, _onMouseLeave
                RemoveHandler marker.MouseEnter, _onMouseEnter
                RemoveHandler marker.MouseLeftButtonDown, _onMouseDown
                RemoveHandler marker.MouseLeftButtonUp, _onMouseUp
                RemoveHandler marker.MouseMove, _onMouseMove
            Next
            _singleElementToMarkerDictionary.Clear()
        End If
    End Sub

    ''' <summary>
    ''' The cursor shows the allowed movement: the horizontal handler moves only up and down, the
    ''' vertical handler only left and right, and the body moves in both directions.
    ''' </summary>
    Private Shared Sub OnMouseEnter(s As Object, e As MouseEventArgs)

        Dim element As FrameworkElement = DirectCast(s, FrameworkElement)

        Select Case element.Name
            Case UiElementNameRoiHorizontalHandler
                element.Cursor = Cursors.ScrollNS
            Case UiElementNameRoiMarker
                element.Cursor = Cursors.ScrollAll
            Case UiElementNameRoiVerticalHandler
                element.Cursor = Cursors.ScrollWE
            Case Else
                Throw New NotSupportedException()
        End Select
    End Sub

    Public Shared Sub OnMouseLeave(s As Object, e As MouseEventArgs)
        DirectCast(s, FrameworkElement).Cursor = Nothing

    End Sub


    Public Sub OnMouseDown(s As Object, e As MouseEventArgs)

        ' Capture keeps MouseMove and MouseLeftButtonUp routed to this element even when a fast
        ' drag leaves its bounds.
        DirectCast(s, FrameworkElement).CaptureMouse()
        _dragDropModeOn = True
        _mouseHasMoved = False

    End Sub

    Public Sub OnMouseUp(s As Object, e As MouseEventArgs)

        Dim element As FrameworkElement = DirectCast(s, FrameworkElement)
        element.ReleaseMouseCapture()

        ' A press and release without movement raises nothing.
        If _dragDropModeOn AndAlso _mouseHasMoved Then
            Dim roiMarker As FrameworkElement = _singleElementToMarkerDictionary(element)

            RaiseEvent MovingFinished(roiMarker, New PositionEventArgs(_lastPosition))

        End If

        _dragDropModeOn = False
    End Sub
    Public Sub OnMouseMove(s As Object, e As MouseEventArgs)

        Dim element As FrameworkElement = DirectCast(s, FrameworkElement)

        ' Moves without a preceding button press are plain hovering and are ignored.
        If _dragDropModeOn Then

            Dim roiMarker As FrameworkElement = _singleElementToMarkerDictionary(element)

            Dim pos As Point = OnMouseMoveSelect(element, e, roiMarker)
            _lastPosition = pos
            _mouseHasMoved = True
        End If

    End Sub

    ''' <summary>
    ''' Constrains the mouse point per child. For example, a marker at Canvas.Left 100 with
    ''' ActualWidth 10 and the mouse at (250, 40) gives (105, 40) for the horizontal handler, so
    ''' only Y follows the mouse. The vertical handler keeps the mouse X and pins Y to the marker's
    ''' vertical centre, and the body passes the mouse point through unchanged.
    ''' </summary>
    Private Function OnMouseMoveSelect(ByVal sender As FrameworkElement, ByVal e As MouseEventArgs, ByVal marker As FrameworkElement) As Point
        Dim pos As Point

        Select Case sender.Name
            Case UiElementNameRoiHorizontalHandler
                pos = GetPositionForHorizontal(e.GetPosition(_parentElement), marker)

                RaiseEvent PositionElement(marker, New PositionEventArgs(pos))
            Case UiElementNameRoiMarker
                pos = e.GetPosition(_parentElement)

                RaiseEvent PositionElement(marker, New PositionEventArgs(pos))
            Case UiElementNameRoiVerticalHandler
                pos = GetPositionForVertical(e.GetPosition(_parentElement), marker)

                RaiseEvent PositionElement(marker, New PositionEventArgs(pos))
            Case Else
                Throw New NotSupportedException()
        End Select
        Return pos
    End Function

    ''' <summary>
    ''' If Canvas.Left was never set on the marker, Canvas.GetLeft returns NaN, and so does the
    ''' resulting X.
    ''' </summary>
    Private Shared Function GetPositionForHorizontal(ByVal position As Point, ByVal marker As FrameworkElement) As Point

        Dim offset As Double = Canvas.GetLeft(marker) + (marker.ActualWidth / 2)

        Return New Point(offset, position.Y)
    End Function

    Private Shared Function GetPositionForVertical(ByVal position As Point, ByVal marker As FrameworkElement) As Point
        Dim offset As Double = Canvas.GetTop(marker) + (marker.ActualHeight / 2)

        Return New Point(position.X, offset)

    End Function

    ''' <summary>
    ''' Any named child that comes back as Nothing is skipped, so a marker may consist of only a
    ''' body or only handlers; each found child gets its own handlers.
    ''' </summary>
    Private Shared Function SplitInSingleElements(ByVal element As FrameworkElement) As List(Of FrameworkElement)
        Dim result As New List(Of FrameworkElement)
        Dim marker As FrameworkElement = FindChildInVisualTree.FindChild(Of FrameworkElement)(element, UiElementNameRoiMarker)
        Dim horizontalHandler As FrameworkElement = FindChildInVisualTree.FindChild(Of FrameworkElement)(element, UiElementNameRoiHorizontalHandler)
        Dim verticalHandler As FrameworkElement = FindChildInVisualTree.FindChild(Of FrameworkElement)(element, UiElementNameRoiVerticalHandler)

        AddIfNotNothing(result, marker)
        AddIfNotNothing(result, verticalHandler)
        AddIfNotNothing(result, horizontalHandler)

        Return result
    End Function

    Private Shared Sub AddIfNotNothing(ByVal list As List(Of FrameworkElement), roiElement As FrameworkElement)
        If roiElement IsNot Nothing Then
            list.Add(roiElement)
        End If
    End Sub

End Class
End Namespace
