' Turns a measurement into at most one multi-item algorithm input. The injected filter narrows the
' measurement's items, and those whose Result is of type T are collected in order. They are paired
' with a result sensor taken from the first filtered item. If no item matches, the returned
' collection is empty.
Imports System.Collections.ObjectModel
Imports Obdedex.MeasurementFramework.Measurement
Imports Obdedex.MeasurementFramework.Types
Imports Obdedex.MeasurementFramework.Values

Namespace Obdedex.MeasurementFramework.Algorithms.Management
Public Class SeveralItemsAlgorithmInputFactory(Of T As ValueBase)
    Inherits InputFactory(Of SeveralItemsAlgorithmInput(Of T))

    Private ReadOnly _itemFilter As IFilterMeasurementItems

    Sub New(itemFilter As IFilterMeasurementItems)
        Me._itemFilter = itemFilter
    End Sub

    Public Overrides Function MakeInputs(measurement As SingleMeasurement, alreadyCalculatedResults As IEnumerable(Of MeasurementItem), cuttedWaves As IEnumerable(Of MeasurementItem)) As ReadOnlyCollection(Of Tuple(Of SeveralItemsAlgorithmInput(Of T), ResultSensorAndDevice))
        Dim filteredItems As ReadOnlyCollection(Of MeasurementItem) = Me._itemFilter.Filter(measurement.MeasurementItemCollection)
        Dim matchingItems As List(Of T) = FindMatchingItems(filteredItems)

        ' The sensor comes from the first filtered item even when that item's result is not of
        ' type T and was therefore skipped by FindMatchingItems.
        Dim resultSensor As ResultSensorAndDevice = GetResultSensor(filteredItems)
        Dim result = BuildResult(matchingItems, resultSensor)

        Return New ReadOnlyCollection(Of Tuple(Of SeveralItemsAlgorithmInput(Of T), ResultSensorAndDevice))(result)
    End Function

    Private Shared Function BuildResult(input As List(Of T), resultSensor As ResultSensorAndDevice) As List(Of Tuple(Of SeveralItemsAlgorithmInput(Of T), ResultSensorAndDevice))
        Dim result = New List(Of Tuple(Of SeveralItemsAlgorithmInput(Of T), ResultSensorAndDevice))()

        ' All matching values go into a single input, so the list holds one tuple or none.
        If (input.Count > 0) Then
            Dim resultInput As SeveralItemsAlgorithmInput(Of T) = New SeveralItemsAlgorithmInput(Of T)(input.ToArray())
            result.Add(New Tuple(Of SeveralItemsAlgorithmInput(Of T), ResultSensorAndDevice)(resultInput, resultSensor))
        End If

        Return result
    End Function

    Private Shared Function GetResultSensor(items As ReadOnlyCollection(Of MeasurementItem)) As ResultSensorAndDevice
        Dim result As ResultSensorAndDevice = Nothing
        ' With no filtered items the sensor stays Nothing; BuildResult then also gets no matching
        ' items and returns an empty list, so the Nothing never reaches a tuple.
        If (items.Count > 0) Then
            Dim types As MeasurementItemIdentifierTriple = items(0).IdentifierTriple
            result = New ResultSensorAndDevice(types.SensorType, types.DeviceType, types.ItemType)
            types = Nothing
        End If

        Return result
    End Function

    Private Shared Function FindMatchingItems(items As ReadOnlyCollection(Of MeasurementItem)) As List(Of T)
        Dim result As List(Of T) = New List(Of T)()

        For Each item As MeasurementItem In items
            ' TryCast yields Nothing both for results of another type and for a missing result, so
            ' both are skipped.
            Dim value As T = TryCast(item.Result, T)

            If value IsNot Nothing Then
                result.Add(value)
            End If
        Next

        Return result
    End Function
End Class
End Namespace
