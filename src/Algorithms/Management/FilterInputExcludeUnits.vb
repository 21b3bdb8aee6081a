' Filters measurement items by the unit of their result and drops only those whose unit is in the
' exclusion list. An item whose Result does not implement IHaveAUnit is always kept, including one
' whose Result is Nothing. The two-argument Filter ignores the complete measurement and filters
' only the cut waves.
Imports Obdedex.MeasurementFramework.Units
Imports Obdedex.MeasurementFramework.Measurement
Imports Obdedex.MeasurementFramework.Values

Namespace Obdedex.MeasurementFramework.Algorithms.Management
''' <summary> Excludes items by their unit
''' </summary>
Public Class FilterInputExcludeUnits
    Implements IFilterMeasurementItems

    Private ReadOnly _excludeUnits() As AtomUnit

    Public Sub New(ParamArray units() As AtomUnit)
        ' A ParamArray keeps the caller's array when one is passed directly. Later changes to that
        ' array would change what gets excluded.
        Me._excludeUnits = units
    End Sub

    Public Function Filter(items As IEnumerable(Of MeasurementItem)) As System.Collections.ObjectModel.ReadOnlyCollection(Of Measurement.MeasurementItem) Implements IFilterMeasurementItems.Filter
        Dim result = New List(Of MeasurementItem)
        IncludeAllExceptExcludeUnits(items, result)
        Return New ObjectModel.ReadOnlyCollection(Of MeasurementItem)(result)
    End Function

    Public Function Filter(cuttedWaves As IEnumerable(Of MeasurementItem), completeMeasurement As IEnumerable(Of MeasurementItem)) As ObjectModel.ReadOnlyCollection(Of MeasurementItem) Implements IFilterMeasurementItems.Filter
        Return Filter(cuttedWaves)
    End Function

    Private Sub IncludeAllExceptExcludeUnits(items As IEnumerable(Of MeasurementItem), ByVal result As List(Of MeasurementItem))
        For Each item In items
            Dim resultWithUnit = TryCast(item.Result, IHaveAUnit)
            ' Items are kept when the result has no unit, or has a unit that is not excluded. For
            ' example, with units {A} excluded, an item with unit A is dropped, while items with
            ' unit B, or with no unit, are kept. With no units given, nothing is dropped.
            If (Not resultWithUnit Is Nothing AndAlso Not Me._excludeUnits.Contains(resultWithUnit.Unit)) OrElse resultWithUnit Is Nothing Then
                result.Add(item)
            End If
        Next
    End Sub

End Class
End Namespace
