' Keeps the measurement items whose identifier item type is one of the configured item types, in
' input order. The two-argument Filter ignores the complete measurement and filters only the cut
' waves.
Imports Obdedex.MeasurementFramework.Measurement
Imports Obdedex.MeasurementFramework.Types

Namespace Obdedex.MeasurementFramework.Algorithms.Management
Public Class FilterInputIncludeItemTypes
    Implements IFilterMeasurementItems

    Private ReadOnly _includeItemTypes() As ItemType

    Public Sub New(ParamArray includeItemTypes() As ItemType)
        ' The ParamArray is stored without a copy. If no item types are given, the array is empty
        ' and Filter returns no items.
        Me._includeItemTypes = includeItemTypes
    End Sub

    Public Function Filter(items As IEnumerable(Of MeasurementItem)) As System.Collections.ObjectModel.ReadOnlyCollection(Of Measurement.MeasurementItem) Implements IFilterMeasurementItems.Filter
        Dim result = New List(Of MeasurementItem)
        IncludeTheIncludeItemTypes(items, result)
        Return New ObjectModel.ReadOnlyCollection(Of MeasurementItem)(result)
    End Function

    Public Function Filter(cuttedWaves As IEnumerable(Of MeasurementItem), completeMeasurement As IEnumerable(Of MeasurementItem)) As ObjectModel.ReadOnlyCollection(Of MeasurementItem) Implements IFilterMeasurementItems.Filter
        Return Filter(cuttedWaves)
    End Function

    Private Sub IncludeTheIncludeItemTypes(items As IEnumerable(Of MeasurementItem), ByVal result As List(Of MeasurementItem))
        For Each item In items
            ' Enumerable.Contains uses the default equality of ItemType. For example, with {A, B}
            ' configured, items of type A or B are kept and all other items are dropped.
            If (Me._includeItemTypes.Contains(item.IdentifierTriple.ItemType)) Then
                result.Add(item)
            End If
        Next
    End Sub

End Class
End Namespace
