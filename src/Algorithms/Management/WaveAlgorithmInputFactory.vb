Imports System.Collections.ObjectModel
Imports Obdedex.MeasurementFramework.Measurement
Imports Obdedex.MeasurementFramework.Values

Namespace Obdedex.MeasurementFramework.Algorithms.Management
    ''' <summary>
    ''' Builds algorithm inputs from cut wave measurement items. Each factory filters the items,
    ''' keeps only those whose Result is a ValueOfWave, and pairs each input with a
    ''' ResultSensorAndDevice copied from that item's IdentifierTriple. WaveAlgorithmInput carries
    ''' just the wave. WaveAndDoubleAlgorithmInput adds a ValueOfDouble, which
    ''' WaveAndDoubleAlgorithmInputFactory first looks up among the measurement's own items and then
    ''' attaches to every wave input. Tuples are returned in the order the filter yields them,
    ''' wrapped in a ReadOnlyCollection.
    ''' </summary>
    Public Class WaveAlgorithmInput
        Inherits AlgorithmInput

        Private ReadOnly _wave As ValueOfWave
        Public Sub New(ByVal wave As ValueOfWave)
            _wave = wave
        End Sub

        Public ReadOnly Property Wave As ValueOfWave
            Get
                Return _wave
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Because it derives from WaveAlgorithmInput, an instance can be used wherever only the wave
    ''' is read; the number is stored beside it.
    ''' </summary>
    Public Class WaveAndDoubleAlgorithmInput
        Inherits WaveAlgorithmInput

        Private ReadOnly _number As ValueOfDouble
        ''' <summary>
        ''' The number comes first and the wave second; the wave is handed to the base constructor,
        ''' so both properties are set once and never change.
        ''' </summary>
        Public Sub New(ByVal number As ValueOfDouble, ByVal wave As ValueOfWave)
            MyBase.New(wave)
            _number = number
        End Sub

        Public ReadOnly Property Number As ValueOfDouble
            Get
                Return _number
            End Get
        End Property
    End Class

    Public Class WaveAlgorithmInputFactory
        Inherits InputFactory(Of WaveAlgorithmInput)

        ''' <summary>
        ''' Decides which items become inputs. It always receives the cut waves, and also the
        ''' measurement's item collection when a measurement is given.
        ''' </summary>
        Private ReadOnly _filter As IFilterMeasurementItems
        Public Sub New(ByVal waveFilter As IFilterMeasurementItems)
            _filter = waveFilter
        End Sub
        ''' <summary>
        ''' Items whose result is not a ValueOfWave are skipped without error. The already
        ''' calculated results are not read.
        ''' </summary>
        Public Overrides Function MakeInputs(ByVal measurement As SingleMeasurement, ByVal alreadyCalculatedResults As IEnumerable(Of MeasurementItem), ByVal cuttedWaves As IEnumerable(Of MeasurementItem)) As ReadOnlyCollection(Of Tuple(Of WaveAlgorithmInput, ResultSensorAndDevice))
            Dim filteredInput = GetFilteredInput(measurement, cuttedWaves)
            Dim result As New List(Of Tuple(Of WaveAlgorithmInput, ResultSensorAndDevice))
            ' Each surviving item yields exactly one tuple. For example, three filtered items
            ' where one holds a non-wave result give two tuples.
            For Each item In filteredInput
                Dim wave = TryCast(item.Result, ValueOfWave)
                If (wave IsNot Nothing) Then
                    result.Add(GetTuple(item, wave))
                End If
            Next
            ' Callers get a read-only view, so they cannot add or remove tuples after the factory
            ' returns.
            Return (New ReadOnlyCollection(Of Tuple(Of WaveAlgorithmInput, ResultSensorAndDevice))(result))
        End Function
        Private Function GetFilteredInput(ByVal measurement As SingleMeasurement, ByVal cuttedWaves As IEnumerable(Of MeasurementItem)) As IEnumerable(Of MeasurementItem)
            ' Without a measurement, the filter gets only the cut waves and no item collection.
            If (measurement IsNot Nothing) Then
                Return _filter.Filter(cuttedWaves, measurement.MeasurementItemCollection)
            Else
                Return _filter.Filter(cuttedWaves)
            End If
        End Function

        ''' <summary>
        ''' The info part copies the sensor, device and item types of the item that supplied the
        ''' wave, so each input records its source identifiers.
        ''' </summary>
        Private Shared Function GetTuple(ByVal element As MeasurementItem, ByVal wave As ValueOfWave) As Tuple(Of WaveAlgorithmInput, ResultSensorAndDevice)
            Dim input As New WaveAlgorithmInput(wave)
            Dim inputInfo As New ResultSensorAndDevice(element.IdentifierTriple.SensorType, element.IdentifierTriple.DeviceType, element.IdentifierTriple.ItemType)
            Return (New Tuple(Of WaveAlgorithmInput, ResultSensorAndDevice)(input, inputInfo))
        End Function
    End Class

    ''' <summary>
    ''' Pairs every filtered wave with the single number found in the measurement.
    ''' </summary>
    Public Class WaveAndDoubleAlgorithmInputFactory
        Inherits InputFactory(Of WaveAndDoubleAlgorithmInput)
        Private ReadOnly _waveFilter As IFilterMeasurementItems
        ''' <summary>
        ''' Applied only to the measurement's whole item collection, never to the cut waves, and
        ''' expected to match at most one item.
        ''' </summary>
        Private ReadOnly _numberFilter As IFilterMeasurementItems
        Public Sub New(ByVal waveFilter As IFilterMeasurementItems, ByVal numberFilter As IFilterMeasurementItems)
            _waveFilter = waveFilter
            _numberFilter = numberFilter
        End Sub
        ''' <summary>
        ''' The already calculated results are not read here either; only the measurement and the
        ''' cut waves contribute.
        ''' </summary>
        Public Overrides Function MakeInputs(ByVal measurement As SingleMeasurement, ByVal alreadyCalculatedResults As IEnumerable(Of MeasurementItem), ByVal cuttedWaves As IEnumerable(Of MeasurementItem)) As ReadOnlyCollection(Of Tuple(Of WaveAndDoubleAlgorithmInput, ResultSensorAndDevice))
            Dim result As New List(Of Tuple(Of WaveAndDoubleAlgorithmInput, ResultSensorAndDevice))
            ' Unlike WaveAlgorithmInputFactory, this path reads measurement's items directly, so
            ' measurement must not be Nothing.
            Dim number As ValueOfDouble = GetNumber(measurement)
            ' With no number item, or one that is not a ValueOfDouble, no inputs are produced.
            If (number IsNot Nothing) Then
                AddInputForValidWaves(measurement, number, cuttedWaves, result)
            End If
            Return (New ReadOnlyCollection(Of Tuple(Of WaveAndDoubleAlgorithmInput, ResultSensorAndDevice))(result))
        End Function
        Private Sub AddInputForValidWaves(ByVal measurement As SingleMeasurement, ByVal number As ValueOfDouble, ByVal cuttedWaves As IEnumerable(Of MeasurementItem), ByVal result As List(Of Tuple(Of WaveAndDoubleAlgorithmInput, ResultSensorAndDevice)))
            ' Unlike the number lookup, the wave filter sees both the cut waves and the
            ' measurement's items, matching the non-Nothing branch of WaveAlgorithmInputFactory.
            Dim cuttedWavesFiltered = _waveFilter.Filter(cuttedWaves, measurement.MeasurementItemCollection)
            For Each cuttedWaveItem In cuttedWavesFiltered
                Dim wave = TryCast(cuttedWaveItem.Result, ValueOfWave)
                If (wave IsNot Nothing) Then
                    ' The same number instance is shared by all inputs of this measurement.
                    result.Add(GetTuple(cuttedWaveItem, wave, number))
                End If
            Next
        End Sub
        Private Shared Function GetTuple(ByVal element As MeasurementItem, ByVal wave As ValueOfWave, ByVal number As ValueOfDouble) As Tuple(Of WaveAndDoubleAlgorithmInput, ResultSensorAndDevice)
            Dim input As New WaveAndDoubleAlgorithmInput(number, wave)
            Dim inputInfo As New ResultSensorAndDevice(element.IdentifierTriple.SensorType, element.IdentifierTriple.DeviceType, element.IdentifierTriple.ItemType)
            Return (New Tuple(Of WaveAndDoubleAlgorithmInput, ResultSensorAndDevice)(input, inputInfo))
        End Function
        ''' <summary>
        ''' Zero matches return Nothing. One match whose result is not a ValueOfDouble also returns
        ''' Nothing through TryCast, so MakeInputs treats both cases alike and produces an empty
        ''' collection.
        ''' </summary>
        Private Function GetNumber(ByVal measurement As SingleMeasurement) As ValueOfDouble
            Dim numberItems = _numberFilter.Filter(measurement.MeasurementItemCollection)
            ' More than one matching number would make the pairing ambiguous, so this throws
            ' instead of choosing one.
            If (numberItems.Count > 1) Then
                Throw (New ArgumentException("More than one number item was found."))
            ElseIf (numberItems.Count = 1) Then
                ' Count is 1 in this branch, so FirstOrDefault returns that single item rather
                ' than Nothing.
                Return (TryCast(numberItems.FirstOrDefault.Result, ValueOfDouble))
            Else
                Return (Nothing)
            End If
        End Function
    End Class
End Namespace
