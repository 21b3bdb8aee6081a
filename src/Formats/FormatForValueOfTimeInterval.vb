' Formats time-interval results both as text and as a rectangle on a graph. As text, interval data
' becomes its start and stop seconds, and any other data goes through ToString. For the graph,
' FormatToGraphRepresentation wraps the item, and FormatForGraph asks a TimeIntervalRenderer for
' points sized to the render target. BuildPathGeometry turns one two-point figure into a frozen
' rectangle. BuildPath then styles that rectangle with the current brushes, thickness and
' visibility, which are held as change-notifying properties.
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports Obdedex.MeasurementFramework.Formats.Rendering
Imports Obdedex.MeasurementFramework.Measurement
Imports Obdedex.MeasurementFramework.Values

Namespace Obdedex.MeasurementFramework.Formats

''' <summary>
''' Format for a value of a time interval (<see cref="ValueOfTimeInterval"/>).
''' </summary>
Public Class FormatForValueOfTimeInterval
    Inherits Format

    ''' <summary>
    ''' The standard StrokeThickness.
    ''' </summary>
    Public Const StrokeThicknessStandard As Double = 1.0
    ''' <summary>
    ''' The StrokeThickness when the mouse is positioned over the rectangle.
    ''' </summary>
    Public Const StrokeThicknessMouseOver As Double = 2.0

    ''' <summary>The initial values for stroke/fill color are for places where no values are read yet and the BackgroundPanel
    ''' color is not set.</summary>
    Private _strokeColor As Brush = New SolidColorBrush(Color.FromArgb(60, 251, 170, 70))
    ''' <summary>
    ''' This is a separate brush instance from the stroke brush, though it has the same translucent
    ''' color (alpha 60 of 255). Until either is set, the outline and the fill therefore look alike.
    ''' </summary>
    Private _fillColor As Brush = New SolidColorBrush(Color.FromArgb(60, 251, 170, 70))

    Private _strokeThickness As Double = StrokeThicknessStandard

    Public Property FillColor As Brush
        Get
            Return _fillColor
        End Get
        Set(value As Brush)
            ' Unlike the other setters, this one raises the change notice even when the same brush
            ' is assigned again.
            _fillColor = value
            OnPropertyChanged(NameOf(FillColor))
        End Set
    End Property

    Public Property StrokeThickness As Double
        Get
            Return _strokeThickness
        End Get
        Set(value As Double)
            If value <> _strokeThickness Then
                _strokeThickness = value
                OnPropertyChanged(NameOf(StrokeThickness))
            End If
        End Set
    End Property

    Public Property StrokeColor As Brush
        Get
            Return _strokeColor
        End Get
        Set(value As Brush)
            ' The comparison is by reference, so a new brush of identical color still counts as a
            ' change and notifies.
            If value IsNot _strokeColor Then
                _strokeColor = value
                OnPropertyChanged(NameOf(StrokeColor))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Visible is the zero value of Visibility, so rectangles start visible until this is changed.
    ''' </summary>
    Private _defaultVisibility As Visibility

    Public Property DefaultVisibility As Visibility
        Get
            Return _defaultVisibility
        End Get
        Set(value As Visibility)
            If value <> _defaultVisibility Then
                _defaultVisibility = value
                OnPropertyChanged(NameOf(DefaultVisibility))
            End If
        End Set
    End Property

    ''' <inheritdoc />
    Public Overrides ReadOnly Property SupportsStringRepresentation As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <inheritdoc />
    Public Overrides ReadOnly Property SupportsGraphRepresentation As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <inheritdoc />
    Public Overrides ReadOnly Property SupportsLateFormat As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <inheritdoc />
    Public Overrides Function FormatToStringRepresentation(item As MeasurementItem, culture As Globalization.CultureInfo) As FormattedMeasurementItemForStringRepresentation
        ' The string result is tied to a new FormatForValueOfString rather than to this instance.
        Dim formattedItem As New FormattedMeasurementItemForStringRepresentation(New FormatForValueOfString(), item, culture)
        ' When Data is Nothing, Value is left as the constructor set it.
        If Not item.Result.Data Is Nothing Then
            Dim value As TimeIntervalData = TryCast(item.Result.Data, TimeIntervalData)
            If Not value Is Nothing Then
                Dim startTime As Double = value.StartTimeInSeconds
                Dim stopTime As Double = value.StopTimeInSeconds
                ' g3 keeps three significant digits. With the invariant culture, start 1.23456 and
                ' stop 12.5 give "1.23 s - 12.5 s", and a start of 1234.5 would show as "1.23E+03
                ' s".
                formattedItem.Value = String.Format(culture, "{0:g3} s - {1:g3} s", startTime, stopTime)
            Else
                formattedItem.Value = item.Result.Data.ToString
            End If
        Else
            'do nothing
        End If
        Return formattedItem
    End Function

    ''' <inheritdoc />
    Public Overrides Function FormatToGraphRepresentation(item As MeasurementItem, culture As Globalization.CultureInfo, viewGroupData As ViewGroupData) As FormattedMeasurementItemForGraphRepresentation
        Return New FormattedMeasurementItemForGraphRepresentation(Me, item, culture, viewGroupData)
    End Function

    ''' <inheritdoc />
    Public Overrides Function FormatForGraph(formattedItem As FormattedMeasurementItem) As ListOfPointsCollection

        ' DirectCast throws InvalidCastException if the item was not built by
        ' FormatToGraphRepresentation.
        If (DirectCast(formattedItem, FormattedMeasurementItemForGraphRepresentation).RenderTarget Is Nothing) Then
            Return New ListOfPointsCollection()
        Else
            Dim formattedMeasurementItemForGraphRepresentation As FormattedMeasurementItemForGraphRepresentation = DirectCast(formattedItem, FormattedMeasurementItemForGraphRepresentation)
            ' CType throws if the result is not a ValueOfTimeInterval. The renderer maps the
            ' interval's times through the item's viewport.
            Dim timeIntervalData As TimeIntervalData = (CType(formattedMeasurementItemForGraphRepresentation.Item.Result, ValueOfTimeInterval)).Data
            Return (New TimeIntervalRenderer(formattedMeasurementItemForGraphRepresentation.ViewPort)).RenderData(GetSize(formattedMeasurementItemForGraphRepresentation), timeIntervalData)
        End If

        'RenderTarget is nothing: canvas not yet rendered: return (no coordinates, every format renderer handles this)
    End Function

    Private Shared Function GetSize(item As FormattedMeasurementItemForGraphRepresentation) As Size
        ' RenderSize is in device-independent pixels, which is the space the renderer's points are
        ' placed in.
        Return (item.RenderTarget.RenderSize)
    End Function


    ''' <inheritdoc />
    Public Overrides Function BuildPathGeometry(pathFigure As ListOfPointsCollection) As Geometry
        Return BuildRectangleGeometry(pathFigure)
    End Function

    Friend Shared Function BuildRectangleGeometry(pathFigure As ListOfPointsCollection) As RectangleGeometry
        Dim result As New RectangleGeometry
        ' Any other shape, such as zero figures, two figures or a three-point figure, leaves the
        ' geometry's default rectangle unset.
        If (ThereAreTwoPoints(pathFigure)) Then
            Dim start As Point = pathFigure(0)(0)
            Dim [end] As Point = pathFigure(0)(1)
            ' Rect normalizes the two corners. For example, start (50,10) and end (20,40) give X
            ' 20, Y 10, width 30 and height 30.
            result.Rect = New Rect(start, [end])
        End If
        ' Freezing makes the geometry read-only, which lets it be used from a thread other than
        ' the one that created it.
        result.Freeze()
        Return result
    End Function

    Private Shared Function ThereAreTwoPoints(pathFigure As ListOfPointsCollection) As Boolean
        Return pathFigure.Count = 1 AndAlso pathFigure.Item(0).Count = 2
    End Function

    ''' <inheritdoc />
    Protected Overrides Function BuildPath(geometry As Geometry, item As FormattedMeasurementItemForGraphRepresentation) As Path
        ' The brushes, thickness and visibility are read at the moment of the call, so later
        ' property changes do not restyle paths already built. The tooltip shows the label of the
        ' item's type.
        Return New Path() With {.Stroke = StrokeColor, .Fill = FillColor, .SnapsToDevicePixels = True, .StrokeThickness = StrokeThickness, .ToolTip = item.Item.IdentifierTriple.ItemType.LabelResource.Label, .Data = geometry, .Visibility = DefaultVisibility}
    End Function

End Class
End Namespace
