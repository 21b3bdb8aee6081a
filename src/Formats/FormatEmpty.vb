Imports Obdedex.MeasurementFramework.Measurement
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports System.Globalization

Namespace Obdedex.MeasurementFramework.Formats

    ''' <summary>
    ''' Represents the empty Format
    ''' </summary>
    Public Class FormatEmpty
        Inherits Format

        ''' <summary>
        ''' A Format that renders nothing: both support flags report False, the two representation
        ''' methods only wrap the item in plain formatted-item objects, and the graph methods return
        ''' empty point collections. BuildPath gives the supplied geometry a Path with no styling.
        ''' </summary>
        Public Overrides ReadOnly Property SupportsGraphRepresentation As Boolean
            Get
                ' Fixed at False, whatever item or culture is in play.
                Return False
            End Get
        End Property

        Public Overrides ReadOnly Property SupportsStringRepresentation As Boolean
            Get
                ' Also fixed at False, matching the graph flag.
                Return False
            End Get
        End Property

        Public Overrides Function FormatToGraphRepresentation(
            item As MeasurementItem,
            culture As CultureInfo,
            viewGroupData As ViewGroupData) As FormattedMeasurementItemForGraphRepresentation

            ' Passes Me as the format, so the wrapper refers back to this empty format; the item
            ' is not transformed here.
            Return New FormattedMeasurementItemForGraphRepresentation(Me, item, culture, viewGroupData)
        End Function

        Public Overrides Function FormatToStringRepresentation(
            item As MeasurementItem,
            culture As CultureInfo) As FormattedMeasurementItemForStringRepresentation

            Return New FormattedMeasurementItemForStringRepresentation(Me, item, culture)
        End Function

        Public Overrides Function FormatForGraph(formattedItem As FormattedMeasurementItem) As ListOfPointsCollection
            ' A fresh empty collection on each call, so there is nothing to draw.
            Return New ListOfPointsCollection
        End Function

        Public Overrides Function FormatForGraphPreview(formattedItem As FormattedMeasurementItem, renderOnlyPreview As Boolean) As ListOfPointsCollection
            ' renderOnlyPreview has no effect: either way the result is a new empty collection, as
            ' in FormatForGraph.
            Return New ListOfPointsCollection
        End Function

        Protected Overrides Function BuildPath(
            ByVal geometry As Geometry, item As FormattedMeasurementItemForGraphRepresentation) As Path
            ' No Stroke or Fill is set, so this path draws nothing visible.
            Return New Path() With {.Data = geometry}
        End Function

    End Class

End Namespace
