' Turns a measurement's cut waves and stored items into typed inputs for measurement algorithms,
' each paired with a ResultSensorAndDevice that says where the result belongs. The trigger factory
' runs two WaveAndDoubleAlgorithmInputFactory instances, one over the main waves and one over the
' single trigger wave picked by a filter. It then attaches that trigger wave and a time interval
' to every main input. TwoWavesAlgorithmInputFactory pairs exactly one wave from each of two
' filters. The two filter classes choose items, either by a sensor type stored in another item's
' data or by leaving out item types.
Imports System.Collections.ObjectModel
Imports Obdedex.MeasurementFramework.Measurement
Imports Obdedex.MeasurementFramework.Types
Imports Obdedex.MeasurementFramework.Values
Imports Obdedex.MeasurementFramework.Units

Namespace Obdedex.MeasurementFramework.Algorithms.Management
    ''' <summary>
    ''' Produces inputs only when exactly one trigger input is found; otherwise MakeInputs returns
    ''' an empty collection without building any main inputs.
    ''' </summary>
    Public Class TriggerWaveAndDoubleAlgorithmInputFactory
        Inherits InputFactory(Of WaveTriggerWaveAndDoubleAlgorithmInput)

        ''' <summary>
        ''' Called with the cut waves and the full measurement item collection, so a filter such as
        ''' FilterInputForItemTypeAndTriggerItemType can look up the trigger sensor outside the cut
        ''' waves.
        ''' </summary>
        Private ReadOnly _triggerWaveFilter As IFilterMeasurementItems
        ''' <summary>
        ''' When Nothing, each input keeps the sensor chosen by the main wave factory; otherwise
        ''' SetOutputSensor puts this sensor type on every result.
        ''' </summary>
        Private ReadOnly _sensorResult As SensorType

        Private ReadOnly _waveAndDoubleInputFactory As WaveAndDoubleAlgorithmInputFactory
        ''' <summary>
        ''' Its wave filter includes everything because the trigger filter has already narrowed the
        ''' waves; it shares the number filter with the main factory.
        ''' </summary>
        Private ReadOnly _triggerWaveAndDoubleInputFactory As WaveAndDoubleAlgorithmInputFactory

        ''' <summary>
        ''' Optional; when Nothing, GetInterval spans the whole trigger wave instead of looking up
        ''' an interval item.
        ''' </summary>
        Private ReadOnly _mainSignalIntervalFilter As IFilterMeasurementItems

        ''' <summary>
        ''' Main constructor; the shorter overloads forward Nothing for the interval filter or the
        ''' output sensor type.
        ''' </summary>
        Public Sub New(waveFilter As IFilterMeasurementItems, numberFilter As IFilterMeasurementItems, mainSignalIntervalFilter As IFilterMeasurementItems, triggerWaveIdentifierFilter As IFilterMeasurementItems, outputSensorType As SensorType)
            _waveAndDoubleInputFactory = New WaveAndDoubleAlgorithmInputFactory(waveFilter, numberFilter)
            _triggerWaveAndDoubleInputFactory = New WaveAndDoubleAlgorithmInputFactory(New FilterInputIncludeAll(), numberFilter)
            _triggerWaveFilter = triggerWaveIdentifierFilter
            _mainSignalIntervalFilter = mainSignalIntervalFilter
            _sensorResult = outputSensorType
        End Sub

        Public Sub New(waveFilter As IFilterMeasurementItems, numberFilter As IFilterMeasurementItems, mainSignalIntervalFilter As IFilterMeasurementItems, triggerWaveIdentifierFilter As IFilterMeasurementItems)
            Me.New(waveFilter, numberFilter, mainSignalIntervalFilter, triggerWaveIdentifierFilter, Nothing)
        End Sub

        ''' <summary>
        ''' This four-argument overload differs from the previous one only by its last parameter's
        ''' type: a SensorType here, an interval filter there.
        ''' </summary>
        Public Sub New(waveFilter As IFilterMeasurementItems, numberFilter As IFilterMeasurementItems, triggerWaveIdentifierFilter As IFilterMeasurementItems, outputSensorType As SensorType)
            Me.New(waveFilter, numberFilter, Nothing, triggerWaveIdentifierFilter, outputSensorType)
        End Sub

        Public Sub New(waveFilter As IFilterMeasurementItems, numberFilter As IFilterMeasurementItems, triggerWaveIdentifierFilter As IFilterMeasurementItems)
            Me.New(waveFilter, numberFilter, Nothing, triggerWaveIdentifierFilter, Nothing)
        End Sub

        Public Overrides Function MakeInputs(measurement As SingleMeasurement, alreadyCalculatedResults As IEnumerable(Of MeasurementItem), cuttedWaves As IEnumerable(Of MeasurementItem)) As ReadOnlyCollection(Of Tuple(Of WaveTriggerWaveAndDoubleAlgorithmInput, ResultSensorAndDevice))
            Dim toReturn As New List(Of Tuple(Of WaveTriggerWaveAndDoubleAlgorithmInput, ResultSensorAndDevice))
            Dim triggerWaveItems = _triggerWaveFilter.Filter(cuttedWaves.ToArray, measurement.MeasurementItemCollection)

            ' The trigger wave goes through the same wave-and-number pairing as the main waves, so
            ' its input also carries a number.
            Dim triggerWaveAndDouble = _triggerWaveAndDoubleInputFactory.MakeInputs(measurement, alreadyCalculatedResults, triggerWaveItems)

            ' Zero or several trigger inputs both lead to an empty result.
            If triggerWaveAndDouble.Count = 1 Then
                Dim waveAndDoubles = _waveAndDoubleInputFactory.MakeInputs(measurement, alreadyCalculatedResults, cuttedWaves)
                ' The interval is taken from the trigger wave, not from each main wave.
                Dim interval = Me.GetInterval(measurement, alreadyCalculatedResults, triggerWaveAndDouble.First.Item1.Wave)
                ' The output sensor is replaced before the trigger is attached; device type and
                ' source item type still come from each main input.
                toReturn = SetTriggerWaveAndInterval(SetOutputSensor(waveAndDoubles), triggerWaveAndDouble.First, interval)
            End If

            Return New ReadOnlyCollection(Of Tuple(Of WaveTriggerWaveAndDoubleAlgorithmInput, ResultSensorAndDevice))(toReturn)
        End Function

        ''' <summary>
        ''' Searches stored items and earlier results together, so an interval calculated by a
        ''' previous algorithm can be used here.
        ''' </summary>
        Private Function GetInterval(measurement As SingleMeasurement, alreadyCalculatedResults As IEnumerable(Of MeasurementItem), wave As ValueOfWave) As ValueOfTimeInterval
            Dim items = GetAllMeasurementItems(measurement, alreadyCalculatedResults)
            If _mainSignalIntervalFilter Is Nothing Then
                Return GetIntervalForWholeWave(wave)
            End If
            ' The exact type comparison skips any item whose result is a subclass of
            ' ValueOfTimeInterval.
            Dim foundItems = _mainSignalIntervalFilter.Filter(items).Where(Function(p) p.Result.GetType = GetType(ValueOfTimeInterval))
            Return GetIntervalFromFoundItems(wave, foundItems)
        End Function

        Private Shared Function GetIntervalFromFoundItems(wave As ValueOfWave, items As IEnumerable(Of MeasurementItem)) As ValueOfTimeInterval
            ' Several matching interval items are an error; none falls back to the whole trigger
            ' wave.
            If items.Count > 1 Then
                Throw New ArgumentException("More than one interval item was found.")
            End If

            If items.Count = 1 Then
                Return TryCast(items.First.Result, ValueOfTimeInterval)
            Else
                Return GetIntervalForWholeWave(wave)
            End If
        End Function

        ''' <summary>
        ''' Uses the wave's own start and end times, so a wave from 0.5 s to 2.5 s gives an interval
        ''' of 0.5–2.5 s in seconds with the wave's significant digits. This differs from
        ''' WaveTriggerWaveAndDoubleAlgorithmInput.GetWholeWaveInterval, which always starts at 0.
        ''' </summary>
        Private Shared Function GetIntervalForWholeWave(wave As ValueOfWave) As ValueOfTimeInterval
            Dim interval = New TimeIntervalData(wave.Data.StartTime, wave.Data.EndTime)
            Return New ValueOfTimeInterval(interval, wave.SignificantDigits, StandardUnits.Second)
        End Function

        ''' <summary>
        ''' Measurement items come first; a Nothing collection of earlier results is allowed and
        ''' adds nothing.
        ''' </summary>
        Private Shared Function GetAllMeasurementItems(measurement As SingleMeasurement, alreadyCalculatedResults As IEnumerable(Of MeasurementItem)) As List(Of MeasurementItem)
            Dim toReturn = New List(Of MeasurementItem)()
            toReturn.AddRange(measurement.MeasurementItemCollection)
            If alreadyCalculatedResults IsNot Nothing Then
                toReturn.AddRange(alreadyCalculatedResults)
            End If
            Return toReturn
        End Function

        ''' <summary>
        ''' Builds new tuples rather than changing the input; the wave-and-number input object
        ''' itself is reused unchanged.
        ''' </summary>
        Private Function SetOutputSensor(input As IEnumerable(Of Tuple(Of WaveAndDoubleAlgorithmInput, ResultSensorAndDevice))) As IEnumerable(Of Tuple(Of WaveAndDoubleAlgorithmInput, ResultSensorAndDevice))
            If _sensorResult Is Nothing Then
                Return input
            End If
            Dim toReturn = New List(Of Tuple(Of WaveAndDoubleAlgorithmInput, ResultSensorAndDevice))
            For Each inputItem In input
                Dim sensorAndDevice = New ResultSensorAndDevice(_sensorResult, inputItem.Item2.DeviceType, inputItem.Item2.SourceItemType)
                Dim modifiedItem = New Tuple(Of WaveAndDoubleAlgorithmInput, ResultSensorAndDevice)(inputItem.Item1, sensorAndDevice)
                toReturn.Add(modifiedItem)
            Next
            Return toReturn
        End Function

        ''' <summary>
        ''' Every main input receives the same trigger wave and interval, while its number and wave
        ''' come from the main input and its sensor descriptor is passed through.
        ''' </summary>
        Private Shared Function SetTriggerWaveAndInterval(input As IEnumerable(Of Tuple(Of WaveAndDoubleAlgorithmInput, ResultSensorAndDevice)),
                                     trigger As Tuple(Of WaveAndDoubleAlgorithmInput, ResultSensorAndDevice),
                                     interval As ValueOfTimeInterval) As List(Of Tuple(Of WaveTriggerWaveAndDoubleAlgorithmInput, ResultSensorAndDevice))
            Dim toReturn = New List(Of Tuple(Of WaveTriggerWaveAndDoubleAlgorithmInput, ResultSensorAndDevice))
            For Each inputItem In input
                Dim modifiedInput = New WaveTriggerWaveAndDoubleAlgorithmInput(inputItem.Item1.Number, inputItem.Item1.Wave, trigger.Item1.Wave, interval)
                Dim modifiedItem = New Tuple(Of WaveTriggerWaveAndDoubleAlgorithmInput, ResultSensorAndDevice)(modifiedInput, inputItem.Item2)
                toReturn.Add(modifiedItem)
            Next
            Return toReturn
        End Function
    End Class

    ''' <summary>
    ''' Holds two waves plus a unit prefix for the second one; without a prefix argument it defaults
    ''' to SIMetricPrefix with MetricPrefix.None.
    ''' </summary>
    Public Class TwoWavesAlgorithmInput
        Inherits AlgorithmInput

        Private ReadOnly _wave1 As ValueOfWave
        Private ReadOnly _wave2 As ValueOfWave
        Private ReadOnly _prefixForWave2 As IUnitPrefix


        Public Sub New(wave1 As ValueOfWave, wave2 As ValueOfWave)
            Me.New(wave1, wave2, New SIMetricPrefix(MetricPrefix.None))
        End Sub

        Public Sub New(wave1 As ValueOfWave, wave2 As ValueOfWave, prefixForWave2 As IUnitPrefix)
            Me._wave1 = wave1
            Me._wave2 = wave2
            Me._prefixForWave2 = prefixForWave2
        End Sub

        Public ReadOnly Property Wave1 As ValueOfWave
            Get
                Return _wave1
            End Get
        End Property

        Public ReadOnly Property Wave2 As ValueOfWave
            Get
                Return _wave2
            End Get
        End Property

        Public ReadOnly Property PrefixForWave2 As IUnitPrefix
            Get
                Return _prefixForWave2
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Builds at most one input per call, pairing a wave from the first filter with one from the
    ''' second.
    ''' </summary>
    Public Class TwoWavesAlgorithmInputFactory
        Inherits InputFactory(Of TwoWavesAlgorithmInput)

        Private ReadOnly _firstWaveFilter As IFilterMeasurementItems
        Private ReadOnly _secondWaveFilter As IFilterMeasurementItems
        Private ReadOnly _outputPrefixForSecondWave As IUnitPrefix


        Public Sub New(firstWaveFilter As IFilterMeasurementItems, secondWaveFilter As IFilterMeasurementItems)
            Me.New(firstWaveFilter, secondWaveFilter, New SIMetricPrefix(MetricPrefix.None))
        End Sub

        Public Sub New(firstWaveFilter As IFilterMeasurementItems, secondWaveFilter As IFilterMeasurementItems, outputPrefixForSecondWave As IUnitPrefix)
            Me._firstWaveFilter = firstWaveFilter
            Me._secondWaveFilter = secondWaveFilter
            Me._outputPrefixForSecondWave = outputPrefixForSecondWave
        End Sub

        Public Overrides Function MakeInputs(measurement As SingleMeasurement, alreadyCalculatedResults As IEnumerable(Of MeasurementItem), cuttedWaves As IEnumerable(Of MeasurementItem)) As ReadOnlyCollection(Of Tuple(Of TwoWavesAlgorithmInput, ResultSensorAndDevice))
            ' Both filters see the same cut waves and the full measurement, so one item may pass
            ' both filters and be paired with itself.
            Dim firstWaves = _firstWaveFilter.Filter(cuttedWaves.ToArray(), measurement.MeasurementItemCollection)
            Dim secondWaves = _secondWaveFilter.Filter(cuttedWaves.ToArray(), measurement.MeasurementItemCollection)

            Dim toReturn = New List(Of Tuple(Of TwoWavesAlgorithmInput, ResultSensorAndDevice))

            ' Any count other than one on either side yields an empty collection.
            If (firstWaves.Count = 1 AndAlso secondWaves.Count = 1) Then
                AddResults(firstWaves, secondWaves, toReturn)
            End If

            Return New ReadOnlyCollection(Of Tuple(Of TwoWavesAlgorithmInput, ResultSensorAndDevice))(toReturn)
        End Function

        Private Sub AddResults(firstWaves As IEnumerable(Of MeasurementItem), secondWaves As IEnumerable(Of MeasurementItem), results As ICollection(Of Tuple(Of TwoWavesAlgorithmInput, ResultSensorAndDevice)))
            Dim firstWaveItem = firstWaves.First
            ' TryCast returns Nothing for non-wave results, so if either item is not a ValueOfWave
            ' nothing is added.
            Dim firstWave = TryCast(firstWaveItem.Result, ValueOfWave)
            Dim secondWave = TryCast(secondWaves.First.Result, ValueOfWave)
            If firstWave IsNot Nothing AndAlso secondWave IsNot Nothing Then
                Dim input = New TwoWavesAlgorithmInput(firstWave, secondWave, Me._outputPrefixForSecondWave)
                ' The result is filed under the first wave's sensor, device and item type; the
                ' second wave's identity plays no part.
                Dim sensorAndDevice = New ResultSensorAndDevice(firstWaveItem.IdentifierTriple.SensorType, firstWaveItem.IdentifierTriple.DeviceType, firstWaveItem.IdentifierTriple.ItemType)
                results.Add(New Tuple(Of TwoWavesAlgorithmInput, ResultSensorAndDevice)(input, sensorAndDevice))
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Three-argument overloads differ only by their third parameter's type: a ValueOfTimeInterval
    ''' makes the current wave the trigger, while a ValueOfWave takes a separate trigger with a
    ''' whole-wave interval.
    ''' </summary>
    Public Class WaveTriggerWaveAndDoubleAlgorithmInput
        Inherits WaveAndDoubleAlgorithmInput

        Private ReadOnly _triggerWave As ValueOfWave
        Private ReadOnly _mainSignalInterval As ValueOfTimeInterval

        Public ReadOnly Property TriggerWave As ValueOfWave
            Get
                Return _triggerWave
            End Get
        End Property

        Public ReadOnly Property MainSignalInterval As ValueOfTimeInterval
            Get
                Return _mainSignalInterval
            End Get
        End Property

        ''' <summary>
        ''' Both defaults apply: the current wave is also the trigger, and the interval runs from 0
        ''' to the current wave's end time.
        ''' </summary>
        Public Sub New(number As ValueOfDouble, currentWave As ValueOfWave)
            MyClass.New(number, currentWave, GetWholeWaveInterval(currentWave))
        End Sub
        Public Sub New(number As ValueOfDouble, currentWave As ValueOfWave, mainSignalinterval As ValueOfTimeInterval)
            MyClass.New(number, currentWave, currentWave, mainSignalinterval)
        End Sub

        Public Sub New(number As ValueOfDouble, currentWave As ValueOfWave, triggerWave As ValueOfWave)
            MyClass.New(number, currentWave, triggerWave, GetWholeWaveInterval(triggerWave))
        End Sub

        Public Sub New(number As ValueOfDouble, currentWave As ValueOfWave, triggerWave As ValueOfWave, mainSignalinterval As ValueOfTimeInterval)
            MyBase.New(number, currentWave)
            _triggerWave = triggerWave
            _mainSignalInterval = mainSignalinterval
        End Sub

        ''' <summary>
        ''' Starts at 0.0, not at the wave's start time, and uses 3 significant digits. A wave
        ''' ending at 2.5 s gives 0.0–2.5 s; a wave with Nothing as Data gives 0.0–0.0. The wave
        ''' object itself must not be Nothing.
        ''' </summary>
        Private Shared Function GetWholeWaveInterval(wave As ValueOfWave) As ValueOfTimeInterval
            Dim timeIntervalData = New TimeIntervalData(0.0, 0.0)
            If wave.Data IsNot Nothing Then
                timeIntervalData = New TimeIntervalData(0.0, wave.Data.EndTime)
            End If
            Return New ValueOfTimeInterval(timeIntervalData, 3, StandardUnits.Second)
        End Function
    End Class

    ''' <summary>
    ''' Finds the trigger wave in two steps: an item of one type stores a SensorType in its result
    ''' data, and the wave with that sensor and the wave item type is returned.
    ''' </summary>
    Public Class FilterInputForItemTypeAndTriggerItemType
        Implements IFilterMeasurementItems

        Private ReadOnly _itemTypeWithTriggerSensor As ItemType
        Private ReadOnly _itemTypeOfWave As ItemType


        Public Sub New(itemTypeWithTriggerSensor As ItemType, itemTypeOfWave As ItemType)
            Me._itemTypeWithTriggerSensor = itemTypeWithTriggerSensor
            Me._itemTypeOfWave = itemTypeOfWave
        End Sub

        Public Function Filter(items As IEnumerable(Of MeasurementItem)) As ReadOnlyCollection(Of MeasurementItem) Implements IFilterMeasurementItems.Filter
            ' The same set serves as both wave pool and measurement, so the trigger item and its
            ' wave must both be in it.
            Return Filter(items.ToArray(), items.ToArray())
        End Function

        Public Function Filter(cuttedWaves As IEnumerable(Of MeasurementItem), completeMeasurement As IEnumerable(Of MeasurementItem)) As ReadOnlyCollection(Of MeasurementItem) Implements IFilterMeasurementItems.Filter
            Dim toReturn As New List(Of MeasurementItem)()
            ' Only the item type identifies the trigger item; its Result.Data is expected to hold
            ' the sensor type.
            Dim triggerItemInResult = completeMeasurement.Where(Function(m) m.IdentifierTriple.ItemType.Equals(_itemTypeWithTriggerSensor))
            ' No trigger item, or more than one, leaves the result empty.
            If triggerItemInResult.Count() = 1 Then
                Dim triggerSensorType = triggerItemInResult.First.Result.Data
                AddTriggerWaveToResultIfAvailable(cuttedWaves, triggerSensorType, toReturn)
            End If

            Return New ReadOnlyCollection(Of MeasurementItem)(toReturn)
        End Function

        Private Sub AddTriggerWaveToResultIfAvailable(itemsArray As IEnumerable(Of MeasurementItem), triggerSensorType As Object, result As ICollection(Of MeasurementItem))
            ' Requires exactly SensorType, not a subclass. Only a single wave matching both the
            ' sensor and the wave item type is added; duplicates give nothing.
            If triggerSensorType IsNot Nothing AndAlso triggerSensorType.GetType() Is GetType(SensorType) Then
                Dim triggerWaveItemInResults = itemsArray.Where(Function(m) m.IdentifierTriple.SensorType.Equals(triggerSensorType)).Where(Function(m) m.IdentifierTriple.ItemType.Equals(_itemTypeOfWave))

                If triggerWaveItemInResults.Count() = 1 Then
                    result.Add(triggerWaveItemInResults.First)
                End If
            End If
        End Sub
    End Class

    ''' <summary>
    ''' Empty common base for algorithm inputs; TwoWavesAlgorithmInput derives from it directly.
    ''' </summary>
    Public MustInherit Class AlgorithmInput
    End Class

    ''' <summary>
    ''' Passes every item except those whose item type is in the exclusion list, keeping input
    ''' order.
    ''' </summary>
    Public Class FilterInputExcludeItemTypes
        Implements IFilterMeasurementItems

        Private ReadOnly _excludeItemTypes As ItemType()


        ''' <summary>
        ''' Called with no item types, it excludes nothing and every item passes.
        ''' </summary>
        Public Sub New(ParamArray itemTypes As ItemType())
            _excludeItemTypes = itemTypes
        End Sub

        Public Function Filter(items As IEnumerable(Of MeasurementItem)) As ReadOnlyCollection(Of MeasurementItem) Implements IFilterMeasurementItems.Filter
            Dim toReturn = New List(Of MeasurementItem)()
            IncludeAllExceptExcludeItemTypes(items, toReturn)
            Return New ReadOnlyCollection(Of MeasurementItem)(toReturn)
        End Function

        ''' <summary>
        ''' The complete measurement is ignored; only the cut waves are filtered.
        ''' </summary>
        Public Function Filter(cuttedWaves As IEnumerable(Of MeasurementItem), completeMeasurement As IEnumerable(Of MeasurementItem)) As ReadOnlyCollection(Of MeasurementItem) Implements IFilterMeasurementItems.Filter
            Return Filter(cuttedWaves)
        End Function

        Private Sub IncludeAllExceptExcludeItemTypes(items As IEnumerable(Of MeasurementItem), ByVal result As IList(Of MeasurementItem))
            For Each item In items
                ' Membership uses LINQ Contains with ItemType's default equality.
                If Not _excludeItemTypes.Contains(item.IdentifierTriple.ItemType) Then
                    result.Add(item)
                End If
            Next
        End Sub
    End Class
End Namespace
