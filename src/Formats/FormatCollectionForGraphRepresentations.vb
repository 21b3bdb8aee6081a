' Marks its formats as able to produce graph output, and turns a measurement item collection into
' a formatted collection for a graph. It does this by handing itself, the items, the culture and
' the parent element to that collection's constructor. The formats it applies come from the
' FormatDictionary passed to the base constructor.
Imports System.Globalization
Imports System.Windows
Imports Obdedex.MeasurementFramework.Measurement

Namespace Obdedex.MeasurementFramework.Formats
Public Class FormatCollectionForGraphRepresentations
    Inherits FormatCollection

    Public Overrides ReadOnly Property SupportsGraphRepresentation As Boolean
        Get
            Return True
        End Get
    End Property

    Public Sub New(formatDictionary As FormatDictionary)
        MyBase.New(formatDictionary)
    End Sub

    Public Overrides Function FormatToGraphRepresentation(items As MeasurementItemCollection, culture As CultureInfo, parentElement As FrameworkElement) As FormattedMeasurementItemCollectionForGraphRepresentation
        Return GetFormattedItems(items, culture, parentElement)
    End Function

    Private Function GetFormattedItems(items As MeasurementItemCollection, culture As CultureInfo, parentElement As FrameworkElement) As FormattedMeasurementItemCollectionForGraphRepresentation

        Return New FormattedMeasurementItemCollectionForGraphRepresentation(Me, items, culture, parentElement)
    End Function
End Class
End Namespace
