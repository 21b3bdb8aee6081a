' Filters measurement items by the unit of their result and keeps only those whose unit is in the
' inclusion list. Unlike the exclude filter, an item whose Result does not implement IHaveAUnit is
' always dropped. The two-argument Filter ignores the complete measurement.
Imports Obdedex.MeasurementFramework.Units
Imports Obdedex.MeasurementFramework.Measurement
Imports Obdedex.MeasurementFramework.Values

Namespace Obdedex.MeasurementFramework.Algorithms.Management
''' <summary> Includes items by their unit
'''</summary>
Public Class FilterInputIncludeUnits
    Implements IFilterMeasurementItems

    Private ReadOnly _includeUnits() As AtomUnit

    Public Sub New(ParamArray units() As AtomUnit)
        ' The caller's ParamArray is kept as is. If no units are given, every item is dropped.
        Me._includeUnits = units
    End Sub

    Public Function Filter(items As IEnumerable(Of MeasurementItem)) As System.Collections.ObjectModel.ReadOnlyCollection(Of Measurement.MeasurementItem) Implements IFilterMeasurementItems.Filter
        Dim result = New List(Of MeasurementItem)
        IncludeAllIncludeUnits(items, result)
        Return New ObjectModel.ReadOnlyCollection(Of MeasurementItem)(result)
    End Function

    Public Function Filter(cuttedWaves As IEnumerable(Of MeasurementItem), completeMeasurement As IEnumerable(Of MeasurementItem)) As ObjectModel.ReadOnlyCollection(Of MeasurementItem) Implements IFilterMeasurementItems.Filter
        Return Filter(cuttedWaves)
    End Function

    Private Sub IncludeAllIncludeUnits(items As IEnumerable(Of MeasurementItem), ByVal result As List(Of MeasurementItem))
        For Each item In items
            Dim resultWithUnit = TryCast(item.Result, IHaveAUnit)
            ' Both conditions must hold. With units {A} included, only items whose result reports
            ' unit A pass; items with unit B, and items without a unit, are dropped.
            If (Not resultWithUnit Is Nothing AndAlso Me._includeUnits.Contains(resultWithUnit.Unit)) Then
                result.Add(item)
            End If
        Next
    End Sub

End Class
End Namespace
