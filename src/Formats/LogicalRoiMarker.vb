' Stores one region-of-interest marker as a time and a normalized value, and converts it back to
' device-independent pixels through the scroll viewer each time PositionInDip is read, so the
' marker follows zooming and resizing. SetPosition converts a clicked DIP point into that stored
' form, while SetTime and SetNormalizedValue each change one coordinate directly. While either
' stored coordinate is NaN, the marker resolves to GetNeutralPoint.
Imports System.Windows

Namespace Obdedex.MeasurementFramework.Formats
''' <summary>
''' A LogicalRoiMarker holds the position of a POI.
''' </summary>
''' <remarks>
''' It can translate and store its position in time and value, so that the rendering is independent of the beat-to-beat spacing of the MeasurementItems.
''' </remarks>
Public Class LogicalRoiMarker

    Public Property RoiMarkerIsSet As Boolean

    Public Property PositionInTimeAndNormalizedValue() As Point
        Get
            Return _positionInTimeAndNormalizedValue
        End Get
        Set(value As Point)
            _positionInTimeAndNormalizedValue = value
        End Set
    End Property

    ''' <summary>
    ''' Recomputed on every read from the stored time and value. Each read also overwrites the
    ''' cached PositionInDipAtSetTime with the result.
    ''' </summary>
    Public ReadOnly Property PositionInDip As Point
        Get
            Dim Position = GetRoiMarkerPointInDipFromTimeAndValue(PositionInTimeAndNormalizedValue)
            _positionInDipAtSetTime = Position
            Return Position
        End Get
    End Property

    Public ReadOnly Property PositionInDipAtSetTime As Point
        Get
            Return _positionInDipAtSetTime
        End Get
    End Property
    ''' <summary>
    ''' Returns (-25, -25) when there is no scroll viewer or no rendered waves. Otherwise x is the
    ''' pixel of the time one full ExtendMinTime-to-ExtendMaxTime span before ExtendMinTime (10 to
    ''' 30 gives time -10), and y is the pixel of NormalizedBound plus ExtendNormalizedValueMax.
    ''' </summary>
    Public Function GetNeutralPoint() As Point
        If _scrollViewer Is Nothing Then Return New Point(-25, -25)
        If _scrollViewer.RenderedWaves Is Nothing Then Return New Point(-25, -25)

        Dim ViewPortData As GlobalViewPortData = _scrollViewer.RenderedWaves.GlobalViewPortData

        Dim YPosition = _scrollViewer.ConvertNormalizedValueToDeviceIndependendPixel(ValueNormalizer.NormalizedBound + ViewPortData.ExtendNormalizedValueMax)
        Dim XPosition = _scrollViewer.ConvertTimeToDeviceIndependentPixel(ViewPortData.ExtendMinTime - (ViewPortData.ExtendMaxTime - ViewPortData.ExtendMinTime))
        Return New Point(XPosition, YPosition)
    End Function

    Public Sub New(scrollViewer As ScrollViewerViewModel)
        _scrollViewer = scrollViewer
    End Sub


    Public Sub SetPosition(newPositionInDip As Point)
        ' The cache keeps exactly the clicked point, not a point converted to time and value and
        ' back.
        _positionInDipAtSetTime = newPositionInDip
        PositionInTimeAndNormalizedValue = GetTimeAndNormalizedValue(newPositionInDip)
    End Sub


    Public Sub SetTime(time As Double)
        ' The cached DIP x is set to NaN because it no longer matches the new time.
        _positionInDipAtSetTime.X = Double.NaN
        _positionInTimeAndNormalizedValue.X = time
    End Sub

    Public Sub SetNormalizedValue(value As Int32)
        _positionInDipAtSetTime.Y = Double.NaN
        _positionInTimeAndNormalizedValue.Y = value
    End Sub


    ''' <summary>
    ''' Returns the distance between Current LogicalPosition and LogicalPosition for pythagoras in DIP
    ''' </summary>
    Public Function GetDistance(otherPositionInDip As Point) As Double
        ' Sums the squared x and y differences without taking a root, giving the squared distance,
        ' which ranks points the same way as the true distance. Each PositionInDip read recomputes
        ' and re-caches this marker's point.
        Dim xDiff = Math.Pow(otherPositionInDip.X - PositionInDip.X, 2)
        Dim yDiff = Math.Pow(otherPositionInDip.Y - PositionInDip.Y, 2)
        Return xDiff + yDiff
    End Function

    ''' <summary>
    ''' Point in time and value, easy used for render
    ''' </summary>
    Private Function GetTimeAndNormalizedValue(positionInDip As Point) As Point
        Return New Point With {
            .X = _scrollViewer.ConvertDeviceIndependentPixelToTime(positionInDip.X),
            .Y = _scrollViewer.ConvertDeviceIndependentPixelValueToNormalizedValue(positionInDip.Y)
        }
    End Function

    ''' <summary>
    ''' Uses the current zoom and size; the normalized value is rounded with CInt before conversion.
    ''' </summary>
    Private Function GetRoiMarkerPointInDipFromTimeAndValue(positionInTimeAndNormalizedValue As Point) As Point
        If HasRealValues(positionInTimeAndNormalizedValue) Then
            'Position in Dip for current zoom and last changed size of TV
            Return New Point With {
                .X = _scrollViewer.ConvertTimeToDeviceIndependentPixel(positionInTimeAndNormalizedValue.X),
                .Y = _scrollViewer.ConvertNormalizedValueToDeviceIndependendPixel(CInt(positionInTimeAndNormalizedValue.Y))
            }
        End If
        Return GetNeutralPoint()
    End Function

    Private Shared Function HasRealValues(p As Point) As Boolean
        Return Not Double.IsNaN(p.X) AndAlso Not Double.IsNaN(p.Y)
    End Function

    Private ReadOnly _scrollViewer As ScrollViewerViewModel


    ''' <summary>
    ''' Both points start as NaN, so a new marker resolves to the neutral point until a position is
    ''' set.
    ''' </summary>
    Private _positionInDipAtSetTime As New Point(Double.NaN, Double.NaN)

    Private _positionInTimeAndNormalizedValue As New Point(Double.NaN, Double.NaN)
End Class
End Namespace
