Imports System.Collections.ObjectModel
Imports Obdedex.MeasurementFramework.Measurement

Namespace Obdedex.MeasurementFramework.Algorithms.Management
''' <summary>
''' Builds the algorithm inputs of a measurement, each paired with the source its result is
''' attributed to.
''' </summary>
Public Interface IMakeInputs

    ''' <summary>
    ''' Makes the inputs from the measurement, the results calculated so far and the (cut) waves.
    ''' </summary>
    Function MakeInputs(measurement As SingleMeasurement, alreadyCalculatedResults As IEnumerable(Of MeasurementItem), cuttedWaves As IEnumerable(Of MeasurementItem)) As ReadOnlyCollection(Of Tuple(Of AlgorithmInput, ResultSensorAndDevice))

End Interface
End Namespace
