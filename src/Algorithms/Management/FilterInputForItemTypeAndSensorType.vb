' Keeps only the measurement items whose identifier matches both the configured item type and the
' configured sensor type. The result is a new read-only list in input order, and the two-argument
' Filter ignores the complete measurement.
Namespace Obdedex.MeasurementFramework.Algorithms.Management
''' <summary> Includes only those items that have the given itemtype
''' </summary>
Public Class FilterInputForItemTypeAndSensorType
    Implements IFilterMeasurementItems

    Private ReadOnly _includeItemType As Types.ItemType
    Private ReadOnly _includeSensorType As Types.SensorType

    ''' <summary>
    ''' Both arguments must be non-Nothing, because Filter calls Equals on them for every item.
    ''' </summary>
    Public Sub New(itemType As Types.ItemType, sensorType As Types.SensorType)
        Me._includeItemType = itemType
        Me._includeSensorType = sensorType
    End Sub

    Public Function Filter(items As IEnumerable(Of Measurement.MeasurementItem)) As System.Collections.ObjectModel.ReadOnlyCollection(Of Measurement.MeasurementItem) Implements IFilterMeasurementItems.Filter
        Dim FilteredItem = New List(Of Measurement.MeasurementItem)
        IncludeItemTypeAndSensorType(items, FilteredItem)
        Return New ObjectModel.ReadOnlyCollection(Of Measurement.MeasurementItem)(FilteredItem)
    End Function

    Public Function Filter(cuttedWaves As IEnumerable(Of Measurement.MeasurementItem), completeMeasurement As IEnumerable(Of Measurement.MeasurementItem)) As ObjectModel.ReadOnlyCollection(Of Measurement.MeasurementItem) Implements IFilterMeasurementItems.Filter
        Return Filter(cuttedWaves)
    End Function

    Private Sub IncludeItemTypeAndSensorType(items As IEnumerable(Of Measurement.MeasurementItem), ByVal result As List(Of Measurement.MeasurementItem))
        For Each item In items
            ' Both parts must match. An item of the right item type but another sensor type is
            ' dropped, and equality is decided by the stored values' own Equals implementations.
            If (_includeItemType.Equals(item.IdentifierTriple.ItemType) AndAlso _includeSensorType.Equals(item.IdentifierTriple.SensorType)) Then
                result.Add(item)
            End If
        Next
    End Sub

End Class
End Namespace
