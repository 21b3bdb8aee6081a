' Lets subclasses build strongly typed algorithm inputs, each paired with the sensor and device
' the result should be filed under. The private IMakeInputs implementation calls the typed
' MakeInputs and copies each pair into a Tuple(Of AlgorithmInput, ...). The copy is needed because
' Tuple(Of T, ...) cannot be treated as Tuple(Of AlgorithmInput, ...).
Imports Obdedex.MeasurementFramework.Measurement

Namespace Obdedex.MeasurementFramework.Algorithms.Management
Public MustInherit Class InputFactory(Of T As AlgorithmInput)
    Implements IMakeInputs

    Public MustOverride Function MakeInputs(measurement As SingleMeasurement, alreadyCalculatedResults As IEnumerable(Of MeasurementItem), cuttedWaves As IEnumerable(Of MeasurementItem)) As ObjectModel.ReadOnlyCollection(Of Tuple(Of T, ResultSensorAndDevice))

    Private Function MakeInputBase(measurement As SingleMeasurement, alreadyCalculatedResults As IEnumerable(Of MeasurementItem), cuttedWaves As IEnumerable(Of MeasurementItem)) As ObjectModel.ReadOnlyCollection(Of Tuple(Of AlgorithmInput, ResultSensorAndDevice)) Implements IMakeInputs.MakeInputs
        Dim result = New List(Of Tuple(Of AlgorithmInput, ResultSensorAndDevice))
        ' Order and count are kept one to one. The inputs themselves are reused, and only the
        ' tuple wrappers are new.
        For Each element In MakeInputs(measurement, alreadyCalculatedResults, cuttedWaves)
            result.Add(New Tuple(Of AlgorithmInput, ResultSensorAndDevice)(element.Item1, element.Item2))
        Next
        Return New ObjectModel.ReadOnlyCollection(Of Tuple(Of AlgorithmInput, ResultSensorAndDevice))(result)
    End Function

End Class
End Namespace
