' Turns measurement items whose result is a ValueOfWave into WPF Path shapes for a graph.
' FormatToGraphRepresentation wraps an item together with this format, its culture and view group
' data. FormatForGraph and FormatForGraphPreview then hand the wave's AlteredWave to a
' WaveGraphRenderer built on that wrapper's ViewPort and sized to its render target, and get back
' lists of points. BuildPathGeometry turns those lists into one frozen StreamGeometry, and
' BuildPath wraps it in a Path styled by this instance's stroke and fill settings, whose setters
' raise property-change notifications.
Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports Obdedex.LogWrapper
Imports Obdedex.MeasurementFramework.Classes
Imports Obdedex.MeasurementFramework.Common
Imports Obdedex.MeasurementFramework
Imports Obdedex.MeasurementFramework.Formats
Imports Obdedex.MeasurementFramework.Measurement
Imports Obdedex.MeasurementFramework.Units
Imports Obdedex.MeasurementFramework.Values

Namespace Obdedex.MeasurementFramework.Formats

Public Class FormatForValueOfWave
    Inherits FormatWithUnit

    ''' <summary>
    ''' Stroke widths for a wave line; the standard width is also the initial StrokeThickness.
    ''' </summary>
    Public Const StrokeThicknessStandard As Double = 1.5
    Public Const StrokeThicknessMouseOver As Double = 2.5

    Private Shared ReadOnly Log As Logger = New Logger("Obdedex.MeasurementFramework.Formats.FormatForValueOfWave")


    Private _strokeColor As Brush = Brushes.Black
    Private _fillColor As Brush = Brushes.Transparent
    Private _strokeThickness As Double = StrokeThicknessStandard
    ''' <summary>
    ''' Stays at the enum's default, Visible, until it is set.
    ''' </summary>
    Private _defaultVisibility As Visibility
    Private _doStroke As Boolean = True
    Private _doFill As Boolean = False

    ''' <summary>
    ''' Backs SupportsLateFormatPreview; it starts True and changes only through
    ''' SetSupportsLateFormatPreview.
    ''' </summary>
    Private _supportsLateFormatPreview As Boolean = True

    Public Property DoFill As Boolean
        Get
            Return _doFill
        End Get
        Set(ByVal value As Boolean)
            ' Unlike most of the other style setters, this one notifies on every set, even when
            ' the value is unchanged.
            _doFill = value
            OnPropertyChanged("DoFill")
        End Set
    End Property

    Public Property FillColor As Brush
        Get
            Return _fillColor
        End Get
        Set(ByVal value As Brush)
            ' Also notifies on every set, without comparing against the old brush.
            _fillColor = value
            OnPropertyChanged("FillColor")
        End Set
    End Property

    Public Property DoStroke As Boolean
        Get
            Return _doStroke
        End Get
        Set(ByVal value As Boolean)
            If value <> _doStroke Then
                _doStroke = value
                OnPropertyChanged("DoStroke")
            End If
        End Set
    End Property

    Public Property StrokeColor As Brush
        Get
            Return _strokeColor
        End Get
        Set(ByVal value As Brush)
            ' Compares by reference, so assigning a different Brush object with the same colour
            ' still notifies.
            If (value IsNot _strokeColor) Then
                _strokeColor = value
                OnPropertyChanged("StrokeColor")
            End If
        End Set
    End Property

    Public Property DefaultVisibility As Visibility
        Get
            Return _defaultVisibility
        End Get
        Set(ByVal value As Visibility)
            If value <> _defaultVisibility Then
                _defaultVisibility = value
                OnPropertyChanged("DefaultVisibility")
            End If
        End Set
    End Property

    Public Property StrokeThickness() As Double
        Get
            Return _strokeThickness
        End Get
        Set(ByVal value As Double)
            If (value <> _strokeThickness) Then
                _strokeThickness = value
                OnPropertyChanged("StrokeThickness")
            End If
        End Set
    End Property

    Public Overrides ReadOnly Property SupportsGraphRepresentation() As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property SupportsLateFormat() As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property SupportsLateFormatPreview() As Boolean
        Get
            Return _supportsLateFormatPreview
        End Get
    End Property

    ''' <summary>
    ''' Write-only switch for SupportsLateFormatPreview; reading goes through the overridden
    ''' property.
    ''' </summary>
    Public WriteOnly Property SetSupportsLateFormatPreview() As Boolean
        Set(ByVal value As Boolean)
            _supportsLateFormatPreview = value
        End Set
    End Property

    Public Overrides Function FormatToGraphRepresentation(ByVal item As MeasurementItem, ByVal culture As CultureInfo, viewGroupData As ViewGroupData) _
            As FormattedMeasurementItemForGraphRepresentation
        ' The returned wrapper carries the item plus the RenderTarget and ViewPort that
        ' FormatForGraph and FormatForGraphPreview later read from it.
        Return New FormattedMeasurementItemForGraphRepresentation(Me, item, culture, viewGroupData)
    End Function

    Public Overrides Function FormatForGraph(ByVal formattedItem As FormattedMeasurementItem) As ListOfPointsCollection
        Dim formatted = TryCast(formattedItem, FormattedMeasurementItemForGraphRepresentation)
        ' A wrapper of another type or one without a render target gives an empty list instead of
        ' throwing, since GetSize reads RenderTarget.RenderSize.
        If formatted Is Nothing OrElse formatted.RenderTarget Is Nothing Then
            Log.Trace("Render Target is nothing. Return empty list.")
            Return New ListOfPointsCollection()
        End If

        Return FormatItemForGraph(formatted)
    End Function

    Private Shared Function FormatItemForGraph(ByVal item As FormattedMeasurementItemForGraphRepresentation) As ListOfPointsCollection
        Dim value = TryCast(item.Item.Result, ValueOfWave)

        If value IsNot Nothing Then
            ' Renders AlteredWave into the render target's current size; a result that is not a
            ' ValueOfWave falls through to an empty list.
            Return GetRenderer(item).RenderData(GetSize(item), value.AlteredWave)
        End If

        Return New ListOfPointsCollection()
    End Function

    Private Shared Function GetSize(ByVal item As FormattedMeasurementItemForGraphRepresentation) As Size
        Return item.RenderTarget.RenderSize
    End Function

    Public Overrides Function FormatForGraphPreview(formattedItem As FormattedMeasurementItem, renderOnlyPreview As Boolean) As ListOfPointsCollection
        Dim formatted = TryCast(formattedItem, FormattedMeasurementItemForGraphRepresentation)
        ' Same guard as FormatForGraph, but without the trace message.
        If formatted Is Nothing OrElse formatted.RenderTarget Is Nothing Then
            Return New ListOfPointsCollection()
        End If

        Return FormatItemForGraphPreview(formatted, renderOnlyPreview)
    End Function

    Private Shared Function FormatItemForGraphPreview(ByVal item As FormattedMeasurementItemForGraphRepresentation, renderOnlyPreview As Boolean) As ListOfPointsCollection
        Dim value = TryCast(item.Item.Result, ValueOfWave)

        If value IsNot Nothing Then
            ' renderOnlyPreview is passed on unchanged; the renderer decides what it selects.
            Return GetRenderer(item).RenderPreviewData(GetSize(item), value.AlteredWave, renderOnlyPreview)
        End If

        Return New ListOfPointsCollection()
    End Function

    Private Shared Function GetRenderer(ByVal item As FormattedMeasurementItemForGraphRepresentation) As WaveGraphRenderer
        ' A new renderer for each call, built on the item's ViewPort, so no renderer is shared
        ' between items or calls.
        Return New WaveGraphRenderer(item.ViewPort)
    End Function

    Public Overrides Function BuildPathGeometry(ByVal pathFigure As ListOfPointsCollection) As Geometry
        Return BuildStreamGeometry(pathFigure)
    End Function

    ''' <summary>
    ''' Null or empty input gives an empty geometry. Each point list becomes one open, filled
    ''' figure, so a path fill brush paints it. A single-point list starts a figure with no
    ''' segment.
    ''' </summary>
    Friend Shared Function BuildStreamGeometry(ByVal pathFigures As ListOfPointsCollection) As StreamGeometry
        Dim geometry = New StreamGeometry()

        Using ctx = geometry.Open()
            If pathFigures IsNot Nothing AndAlso pathFigures.Count > 0 Then
                For Each pathFigure As Collection(Of Point) In pathFigures
                    If pathFigure.Count > 0 Then
                        ' The list's first point starts the figure and is not repeated in the
                        ' polyline, which is why the rest is taken with Skip(1); each segment is
                        ' stroked and joined smoothly.
                        ctx.BeginFigure(pathFigure.First(), True, False)
                        If pathFigure.Count > 1 Then ctx.PolyLineTo(pathFigure.Skip(1).ToList(), True, True)
                    End If
                Next
            End If
        End Using

        ' Frozen geometry is read-only, which lets it be shared by several paths and used from
        ' other threads.
        geometry.Freeze()

        Return geometry
    End Function

    Protected Overrides Function BuildPath(ByVal geometry As Geometry, ByVal item As FormattedMeasurementItemForGraphRepresentation) As Path
        Dim returnValue As New Path()
        ' With DoStroke or DoFill off, that brush stays unset and that part is not drawn;
        ' StrokeThickness is applied either way.
        If Me.DoStroke Then returnValue.Stroke = Me.StrokeColor
        If Me.DoFill Then returnValue.Fill = Me.FillColor
        returnValue.SnapsToDevicePixels = True
        returnValue.StrokeThickness = Me.StrokeThickness
        ' Left and top alignment place the path at the container's top-left instead of the default
        ' stretch.
        returnValue.HorizontalAlignment = System.Windows.HorizontalAlignment.Left
        returnValue.VerticalAlignment = VerticalAlignment.Top
        ' The tooltip is the item type's long label followed by the sensor type's short label in
        ' parentheses, so a long label "X" and a short label "Y" give "X (Y)".
        returnValue.ToolTip = item.Item.IdentifierTriple.ItemType.LabelResource.LabelLong & " (" & item.Item.IdentifierTriple.SensorType.LabelResource.LabelShort & ")"

        returnValue.Data = geometry
        Return returnValue
    End Function
End Class

End Namespace
