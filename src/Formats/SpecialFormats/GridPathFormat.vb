Imports System.Windows
Imports System.Windows.Shapes
Imports System.Windows.Media
Imports Obdedex.MeasurementFramework.Measurement

Namespace Obdedex.MeasurementFramework.Formats.SpecialFormats

''' <summary>
''' Represents the format for the grid lines.
''' </summary>
Public Class GridPathFormat

    ''' <summary>
    ''' Indicates if the path is only rendered or also stroked.
    ''' </summary>
    Public Property DoStroke As Boolean = True

    ''' <summary>
    ''' The color of the path.
    ''' </summary>
    Public Property StrokeColor As Brush = Brushes.LightGray

    ''' <summary>
    ''' The thickness of the path border.
    ''' </summary>
    Public Property StrokeThickness As Double = 1

    ''' <summary>
    ''' Builds a <see cref="Path"/> for the <paramref name="pathFigures"/>.
    ''' </summary>
    ''' <param name="pathFigures">Path figures (may not be nothing)</param>
    ''' <param name="itemVisibility">Indicates if item is visible.</param>
    ''' <returns>The build path.</returns>
    Public Function BuildPath(pathFigures As ListOfPointsCollection, itemVisibility As Visibility) As Path

        If pathFigures Is Nothing Then Throw New ArgumentNullException(NameOf(pathFigures))
        Dim result As Path
        ' Hidden items, or DoStroke being False, still return a Path, but with empty geometry, so
        ' callers never receive Nothing.
        If itemVisibility = Visibility.Visible AndAlso DoStroke Then
            'Line Selectable
            Dim geometry As StreamGeometry = FormatForValueOfWave.BuildStreamGeometry(pathFigures)
            ' The geometry is built before the call; only the Path construction goes through
            ' DispatchOrNot.
            result = UIDispatcherLocator.DispatchOrNot(Function() BuildPath(geometry))
        Else
            result = UIDispatcherLocator.DispatchOrNot(Function() New Path() With {.Data = Geometry.Empty})
        End If
        Return result
    End Function

    Private Function BuildPath(geometry As Geometry) As Path
        Dim result As New Path
        ' This is only reached when DoStroke was True at the check in the public BuildPath.
        If DoStroke Then
            result.Stroke = StrokeColor
        End If
        result.SnapsToDevicePixels = True
        result.StrokeThickness = StrokeThickness
        ' Left/Top alignment keeps the geometry coordinates anchored at the container's top-left
        ' corner.
        result.HorizontalAlignment = HorizontalAlignment.Left
        result.VerticalAlignment = VerticalAlignment.Top
        result.Data = geometry
        Return result
    End Function
End Class
End Namespace
