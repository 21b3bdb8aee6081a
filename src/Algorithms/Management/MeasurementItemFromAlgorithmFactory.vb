' Turns algorithm output into measurement items. The factory joins three things: an algorithm, the
' item type that results are filed under, and an input factory. MakeResults asks the input factory
' for inputs and drops those the algorithm cannot calculate. It calculates the rest, checks each
' value with IsValidResult and wraps it in a MeasurementItem. Each item is identified by the
' result item type and the input's sensor and device, and is marked Ok or Faulted. Subclasses can
' change how the identifier is built by overriding GetResultIdentifierTriple.
Imports Obdedex.MeasurementFramework.Types
Imports Obdedex.MeasurementFramework.Measurement
Imports Obdedex.MeasurementFramework.Values

Namespace Obdedex.MeasurementFramework.Algorithms.Management
Public Class MeasurementItemFromAlgorithmFactory

    Private ReadOnly _algorithm As IAlgorithmBase
    Private ReadOnly _resultItemType As ItemType
    Private ReadOnly _inputFactory As IMakeInputs

    Friend ReadOnly Property Algorithm As IAlgorithmBase
        Get
            Return _algorithm
        End Get
    End Property

    Friend ReadOnly Property ResultItemType As ItemType
        Get
            Return _resultItemType
        End Get
    End Property

    Friend ReadOnly Property InputFactory As IMakeInputs
        Get
            Return _inputFactory
        End Get
    End Property

    Public Sub New(algorithm As IAlgorithmBase, resultItemType As ItemType, inputFactory As IMakeInputs)
        Me._algorithm = algorithm
        Me._resultItemType = resultItemType
        Me._inputFactory = inputFactory
    End Sub

    Public Shared Function Empty() As MeasurementItemFromAlgorithmFactory
        ' Builds a factory from WaveDoNothingAlgorithm, the Empty item type and a wave input
        ' factory whose filter lets every item through.
        Return New MeasurementItemFromAlgorithmFactory(New WaveDoNothingAlgorithm(), StandardItemTypes.Empty, New WaveAlgorithmInputFactory(New FilterInputIncludeAll()))
    End Function

    Public Function MakeResults(originalMeasurement As SingleMeasurement, alreadyCalculatedResults As IEnumerable(Of MeasurementItem), cuttedWaves As IEnumerable(Of MeasurementItem)) As ObjectModel.ReadOnlyCollection(Of MeasurementItem)
        Dim result = New List(Of MeasurementItem)
        Dim inputList = _inputFactory.MakeInputs(originalMeasurement, alreadyCalculatedResults, cuttedWaves)
        ' Inputs are processed in the order the input factory returns them, and each accepted
        ' input adds exactly one item.
        For Each element In inputList
            AddResultIfCanBeCalculated(element, result)
        Next
        Return New ObjectModel.ReadOnlyCollection(Of MeasurementItem)(result)
    End Function

    Private Sub AddResultIfCanBeCalculated(element As Tuple(Of AlgorithmInput, ResultSensorAndDevice), resultList As List(Of MeasurementItem))
        ' Inputs the algorithm rejects are skipped without notice, so the result can hold fewer
        ' items than there were inputs.
        If Me._algorithm.CanCalculate(element.Item1) Then
            Dim value = _algorithm.Calculate(element.Item1)
            ' An invalid value is still added to the results; it is only marked Faulted, not left
            ' out.
            Dim isHealthy = _algorithm.IsValidResult(value)
            Dim resultIdentifier = GetResultIdentifierTriple(Me._resultItemType, element.Item2)
            resultList.Add(GetResultMeasurementItem(value, resultIdentifier, isHealthy))
        End If
    End Sub

    ''' <summary>
    ''' This is the extension point used by MeasurementItemFromAlgorithmFactoryForRoi. The base
    ''' version keeps the configured item type and copies the sensor and device from the input.
    ''' </summary>
    Protected Overridable Function GetResultIdentifierTriple(itemType As ItemType, sensorAndDevice As ResultSensorAndDevice) As MeasurementItemIdentifierTriple
        Return New MeasurementItemIdentifierTriple(itemType, sensorAndDevice.SensorType, sensorAndDevice.DeviceType)
    End Function

    Protected Function GetResultMeasurementItem(data As ValueBase, resultIdentifier As MeasurementItemIdentifierTriple, isHealthy As Boolean) As MeasurementItem
        Dim result = New MeasurementItem(data, resultIdentifier)
        SetHealth(isHealthy, result)
        Return result
    End Function

    Private Shared Sub SetHealth(isHealthy As Boolean, item As MeasurementItem)
        If isHealthy Then
            item.MeasurementItemHealth = MeasurementHealth.Ok
        Else
            item.MeasurementItemHealth = MeasurementHealth.Faulted
        End If
    End Sub
End Class
End Namespace
