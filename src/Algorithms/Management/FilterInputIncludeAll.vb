' Passes every measurement item through unchanged, as a read-only list. The two-argument Filter
' ignores the complete measurement and returns the cut waves.
Imports Obdedex.MeasurementFramework.Measurement

Namespace Obdedex.MeasurementFramework.Algorithms.Management
''' <summary> Simply includes all items
''' </summary>
Public Class FilterInputIncludeAll
    Implements IFilterMeasurementItems

    Public Function Filter(items As IEnumerable(Of MeasurementItem)) As ObjectModel.ReadOnlyCollection(Of MeasurementItem) Implements IFilterMeasurementItems.Filter
        Dim FilteredItem = New List(Of MeasurementItem)
        IncludeAll(items, FilteredItem)
        Return New ObjectModel.ReadOnlyCollection(Of MeasurementItem)(FilteredItem)
    End Function

    Public Function Filter(cuttedWaves As IEnumerable(Of MeasurementItem), completeMeasurement As IEnumerable(Of MeasurementItem)) As ObjectModel.ReadOnlyCollection(Of MeasurementItem) Implements IFilterMeasurementItems.Filter
        Return Filter(cuttedWaves)
    End Function

    Private Shared Sub IncludeAll(measurementItems As IEnumerable(Of MeasurementItem), ByVal result As List(Of MeasurementItem))
        ' AddRange copies the items into a new list, so the returned collection is a snapshot. It
        ' does not change if the source sequence changes later.
        result.AddRange(measurementItems)
    End Sub

End Class
End Namespace
