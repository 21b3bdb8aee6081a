Imports System.Collections.ObjectModel
Imports Obdedex.MeasurementFramework.Algorithms
Imports Obdedex.MeasurementFramework.Algorithms.Management
Imports Obdedex.MeasurementFramework.Measurement
Imports Obdedex.MeasurementFramework.Types
Imports Obdedex.MeasurementFramework.Units
Imports Obdedex.MeasurementFramework.Values
Imports P = Obdedex.MeasurementFramework.Measurement.IParametrizeAProfileWithRoiVirtualMeasurement
Imports V = Obdedex.MeasurementFramework.Measurement.IParametrizeAVirtualMeasurement

''' <summary>
''' Each test builds its inputs from the helpers below. It then calls algorithms directly or runs
''' them through item factories, the calculator, the recalculator or the ROI extractors using
''' Configuration. Tests freely change Configuration's lists and item-type properties; the
''' per-instance fields noted below keep those changes from reaching other tests.
''' </summary>
Public Class AlgorithmTests

    ''' <summary>
    ''' Shared by all tests, unlike the item types below. Add files every item under this sensor
    ''' type, and the calculator test checks that its pulse-count result carries it.
    ''' </summary>
    Private Shared ReadOnly Sensor As New SensorType(Guid.NewGuid(), StandardItemTypes.Generic.LabelResource)
    ' xunit makes a new instance per test, so every test gets its own item types.
    Private ReadOnly WaveType As ItemType = NewItemType()
    Private ReadOnly ResultType As ItemType = NewItemType()
    Private ReadOnly CopyType As ItemType = NewItemType()
    ''' <summary>
    ''' DurationItemType gets a fresh type so the 2.5 s duration item written by RoiOriginal has a
    ''' type of its own, which the ROI extractor rewrites to the window length. Every other item
    ''' type of the configuration stays Empty until a test sets it.
    ''' </summary>
    Private ReadOnly Configuration As New TestConfiguration() With {.DurationItemType = NewItemType()}

    ''' <summary>
    ''' A fresh Guid per call makes each type distinct, so items of different types never meet in
    ''' one measurement lookup or one input filter.
    ''' </summary>
    Private Shared Function NewItemType() As ItemType
        Return New ItemType(Guid.NewGuid(), StandardItemTypes.Generic.LabelResource)
    End Function

    ''' <summary>
    ''' The parameter order differs from WaveData's, which takes the samples first and the sample
    ''' interval last. Calls here read as interval, start time, then samples.
    ''' </summary>
    Private Shared Function Wave(sampleInterval As Double, startTime As Double, ParamArray samples As Single()) As ValueOfWave
        Return New ValueOfWave(New WaveData(samples, startTime, sampleInterval), 4, StandardUnits.Volt)
    End Function

    ' 1 ms sampling; one pulse of 40 samples at level every 100 samples (30..69), zero elsewhere.
    Private Shared Function SquareWave(pulseCount As Integer, level As Single) As ValueOfWave
        ' VB array bounds are inclusive, so this holds pulseCount * 100 samples. For 10 pulses
        ' that is indices 0..999, i.e. 0 to 0.999 s, which is why 0.999 s serves as an interval
        ' end.
        Dim samples(pulseCount * 100 - 1) As Single
        For k = 0 To pulseCount - 1
            For i = 30 To 69
                ' Pulse k covers indices k*100+30 through k*100+69; for example the third pulse (k
                ' = 2) spans 230..269 ms.
                samples(k * 100 + i) = level
            Next
        Next
        Return Wave(0.001, 0, samples)
    End Function

    Private Shared Function Seconds(value As Double) As ValueOfDouble
        Return New ValueOfDouble(value, 4, StandardUnits.Second)
    End Function

    ''' <summary>
    ''' Builds the input the pulse algorithms take: the threshold as a volt value, the measured wave
    ''' and a trigger wave. Without an interval the three-argument constructor is used and no
    ''' main-signal window is given.
    ''' </summary>
    Private Shared Function PulseInput(measured As ValueOfWave, threshold As Double, Optional trigger As ValueOfWave = Nothing, Optional interval As ValueOfTimeInterval = Nothing) As WaveTriggerWaveAndDoubleAlgorithmInput
        Dim number As New ValueOfDouble(threshold, 3, StandardUnits.Volt)
        ' If(trigger, measured) falls back to the measured wave when no trigger is passed, so
        ' detection and reading then use the same samples.
        If interval Is Nothing Then Return New WaveTriggerWaveAndDoubleAlgorithmInput(number, measured, If(trigger, measured))
        Return New WaveTriggerWaveAndDoubleAlgorithmInput(number, measured, If(trigger, measured), interval)
    End Function

    ''' <summary>
    ''' Integral algorithms look up the wave's unit in this map. A wave whose unit is missing cannot
    ''' be calculated, as the Gray wave and the Second-only map in later tests show.
    ''' </summary>
    Private Shared Function VoltTranslator() As Dictionary(Of AtomUnit, AtomUnit)
        Return New Dictionary(Of AtomUnit, AtomUnit) From {{StandardUnits.Volt, StandardUnits.Volt}}
    End Function

    ''' <summary>
    ''' The factory picks the measurement items whose type is among waveTypes, wraps each one as a
    ''' single-wave input and files the algorithm's result under resultType.
    ''' </summary>
    Private Shared Function Factory(algorithm As IAlgorithmBase, resultType As ItemType, ParamArray waveTypes As ItemType()) As MeasurementItemFromAlgorithmFactory
        Return New MeasurementItemFromAlgorithmFactory(algorithm, resultType, New WaveAlgorithmInputFactory(New FilterInputIncludeItemTypes(waveTypes)))
    End Function

    ' Validity is asked through IAlgorithmBase, as the item factories do.
    Private Shared Function IsValid(algorithm As IAlgorithmBase, value As ValueBase) As Boolean
        Return algorithm.IsValidResult(value)
    End Function

    ''' <summary>
    ''' Every item goes in under the shared Sensor and the empty device type, so ValueOf can find
    ''' items by item type alone.
    ''' </summary>
    Private Shared Sub Add(measurement As SingleMeasurement, itemType As ItemType, value As ValueBase)
        Dim manipulator As New MeasurementManipulator(measurement)
        manipulator.SetOrAddMeasurementItem(itemType, Sensor, StandardDeviceTypes.Empty, value)
    End Sub

    Private Shared Function ValueOf(measurement As SingleMeasurement, itemType As ItemType) As ValueBase
        ' Single throws unless exactly one item of the type exists, so each lookup also checks
        ' that a result was neither duplicated nor left out.
        Return measurement.MeasurementItemCollection(itemType).Single().Result
    End Function

    ' A configuration as the library's caller hands it in; every item type not set is Empty.
    Private Class TestConfiguration
        Implements IParametrizeAProfileWithRoiVirtualMeasurement

        ''' <summary>
        ''' Default for every item-type property below; ROI 3's properties keep it in the profile
        ''' test.
        ''' </summary>
        Private Shared ReadOnly E As ItemType = StandardItemTypes.Empty
        ''' <summary>
        ''' Tests fill these three lists. The read-only properties further down wrap them, so
        ''' entries added after construction are still seen by the code that reads the
        ''' configuration.
        ''' </summary>
        Public ReadOnly Algorithms As New List(Of MeasurementItemFromAlgorithmFactory)
        Public ReadOnly Copies As New List(Of ItemType)
        ''' <summary>
        ''' One list backs all three ROI maps, so a mapping added once applies to ROI 1, 2 and 3
        ''' alike.
        ''' </summary>
        Public ReadOnly RoiMap As New List(Of (SourceType As ItemType, DestinationType As ItemType))

        ''' <summary>
        ''' V and P are the import aliases of the two configuration interfaces; each property
        ''' implements the member of the same name.
        ''' </summary>
        Public Property DurationItemType As ItemType = E Implements V.DurationItemType
        Public Property IsComboModeEnabledItemType As ItemType = E Implements V.IsComboModeEnabledItemType
        Public Property IsExtendedMeasurementItemType As ItemType = E Implements V.IsExtendedMeasurementItemType
        Public Property PreMainSignalIntervalItemType As ItemType = E Implements V.PreMainSignalIntervalItemType
        Public Property HasProfileRoiItemType As ItemType = E Implements P.HasProfileRoiItemType
        Public Property StartTimeRoi1ItemType As ItemType = E Implements P.StartTimeRoi1ItemType
        Public Property StartTimeRoi2ItemType As ItemType = E Implements P.StartTimeRoi2ItemType
        Public Property StartTimeRoi3ItemType As ItemType = E Implements P.StartTimeRoi3ItemType
        Public Property EndTimeRoi1ItemType As ItemType = E Implements P.EndTimeRoi1ItemType
        Public Property EndTimeRoi2ItemType As ItemType = E Implements P.EndTimeRoi2ItemType
        Public Property EndTimeRoi3ItemType As ItemType = E Implements P.EndTimeRoi3ItemType
        Public Property DurationRoi1ItemType As ItemType = E Implements P.DurationRoi1ItemType
        Public Property DurationRoi2ItemType As ItemType = E Implements P.DurationRoi2ItemType
        Public Property DurationRoi3ItemType As ItemType = E Implements P.DurationRoi3ItemType
        Public Property PulseCountRoi1ItemType As ItemType = E Implements P.PulseCountRoi1ItemType
        Public Property PulseCountRoi2ItemType As ItemType = E Implements P.PulseCountRoi2ItemType
        Public Property PulseCountRoi3ItemType As ItemType = E Implements P.PulseCountRoi3ItemType

        ''' <summary>
        ''' AsReadOnly runs once when the instance is built. It returns a wrapper over the live
        ''' list, not a copy, so later Adds to Copies show through.
        ''' </summary>
        Public ReadOnly Property ItemTypesToCopy As ReadOnlyCollection(Of ItemType) = Copies.AsReadOnly() Implements V.ItemTypesToCopy
        Public ReadOnly Property ParametrizedAlgorithms As ReadOnlyCollection(Of MeasurementItemFromAlgorithmFactory) = Algorithms.AsReadOnly() Implements V.ParametrizedAlgorithms
        Public ReadOnly Property Roi1ItemTypesToMap As ReadOnlyCollection(Of (SourceType As ItemType, DestinationType As ItemType)) = RoiMap.AsReadOnly() Implements P.Roi1ItemTypesToMap
        Public ReadOnly Property Roi2ItemTypesToMap As ReadOnlyCollection(Of (SourceType As ItemType, DestinationType As ItemType)) = RoiMap.AsReadOnly() Implements P.Roi2ItemTypesToMap
        Public ReadOnly Property Roi3ItemTypesToMap As ReadOnlyCollection(Of (SourceType As ItemType, DestinationType As ItemType)) = RoiMap.AsReadOnly() Implements P.Roi3ItemTypesToMap
    End Class

    <Fact>
    Public Sub IntegralAlgorithms_IntegrateARampByTrapezoids()
        ' Ramp 0..4 at 0.5 s: (0.5 + 1.5 + 2.5 + 3.5) * 0.5 = 4; without the pair holding 0: 3.75.
        Dim ramp = New WaveAlgorithmInput(Wave(0.5, 0, 0, 1, 2, 3, 4))
        ' The translator maps volt to volt, so the ramp's volt samples can be integrated.
        Dim integral As New WaveIntegralAlgorithm(VoltTranslator())

        Assert.Equal(4.0, integral.Calculate(ramp).Data, 9)
        Assert.Equal(3.75, New WaveIntegralWithoutZerosAlgorithm(VoltTranslator()).Calculate(ramp).Data, 9)
        ' A NaN sample drops both pairs it belongs to: only (3 + 4) / 2 * 0.5 is left.
        Assert.Equal(1.75, integral.Calculate(New WaveAlgorithmInput(Wave(0.5, 0, 1, Single.NaN, 3, 4))).Data, 9)

        ' Integral per base number and dose ratio build on the integral.
        Dim perNumber = New RatioFromIntegralPerBaseNumberAlgorithm(integral)
        ' The number 2.0 divides the ramp's integral: 4 / 2 = 2.0, the value asserted next.
        Dim perNumberInput As New WaveAndDoubleAlgorithmInput(New ValueOfDouble(2.0, 3, StandardUnits.Volt), ramp.Wave)
        Assert.True(perNumber.CanCalculate(perNumberInput))
        Assert.Equal(2.0, perNumber.Calculate(perNumberInput).Data, 9)
        ' A wave of a unit the integral has no translation for is not computable; it does not throw.
        Dim grayWave As New ValueOfWave(ramp.Wave.Data, 4, StandardUnits.Gray)
        Assert.False(perNumber.CanCalculate(New WaveAndDoubleAlgorithmInput(perNumberInput.Number, grayWave)))

        Dim doseRatio = New DoseRatioAlgorithm(integral)
        ' The second wave doubles the ramp, so its integral is (1 + 3 + 5 + 7) * 0.5 = 8, and the
        ' ratio of the two integrals is 4 / 8 = 0.5.
        Dim twoWaves As New TwoWavesAlgorithmInput(ramp.Wave, Wave(0.5, 0, 0, 2, 4, 6, 8))
        Dim ratio = doseRatio.Calculate(twoWaves)
        Assert.Equal(0.5, ratio.Data, 9)
        Assert.True(IsValid(doseRatio, ratio))
        ' Both integrals come from volt waves, and the ratio is expected to carry the Empty unit.
        Assert.True(StandardUnits.Empty.Equals(doseRatio.GetResultUnit(twoWaves)))
    End Sub

    <Fact>
    Public Sub ExtremaAndEndSamples_ReadTheWaveInItsUnit()
        ' Samples are one second apart from 0 s: 2, -1, 5, 3. This gives a maximum of 5, a minimum
        ' of -1, a first sample of 2 and a last sample of 3.
        Dim input = New WaveAlgorithmInput(Wave(1, 0, 2, -1, 5, 3))
        Dim begin = New WaveValueAtBeginAlgorithm().Calculate(input)

        Assert.Equal(5.0, New WaveMaxValueAlgorithm().Calculate(input).Data)
        Assert.Equal(-1.0, New WaveMinValueAlgorithm().Calculate(input).Data)
        Assert.Equal(3.0, New WaveValueAtEndAlgorithm().Calculate(input).Data)
        Assert.Equal(2.0, begin.Data)
        ' The first sample is stored as a Double, so the value equals a ValueOfDouble of it.
        Assert.IsType(Of Double)(DirectCast(begin, ValueBase).Data)

        ' A wave with no samples at all. Each of the four algorithms must return NaN and report it
        ' as not valid rather than throw.
        Dim empty = New WaveAlgorithmInput(Wave(1, 0))
        ' Typed as IAlgorithmBase so that Calculate and IsValidResult go through the base
        ' interface, as IsValid does. The result is cast back to ValueOfDouble to read the NaN.
        For Each algorithm As IAlgorithmBase In {New WaveMaxValueAlgorithm(), New WaveMinValueAlgorithm(), New WaveValueAtBeginAlgorithm(), New WaveValueAtEndAlgorithm()}
            Dim result = DirectCast(algorithm.Calculate(empty), ValueOfDouble)
            Assert.True(Double.IsNaN(result.Data))
            Assert.False(IsValid(algorithm, result))
        Next
    End Sub

    <Fact>
    Public Sub AverageAlgorithms_AverageValidSamples()
        ' The samples are 0, 2, 4, 0, NaN and the NaN is skipped. The plain average is (0 + 2 + 4
        ' + 0) / 4 = 1.5, and the average without zeros is (2 + 4) / 2 = 3.
        Dim input = New WaveAlgorithmInput(Wave(1, 0, 0, 2, 4, 0, Single.NaN))
        Dim average As New WaveAverageAlgorithm()

        Assert.Equal(1.5, average.Calculate(input).Data, 9)
        Assert.Equal(3.0, New WaveAverageWithoutZeroAlgorithm().Calculate(input).Data, 9)

        ' A wave whose only sample is NaN leaves nothing to average.
        Dim noSample = average.Calculate(New WaveAlgorithmInput(Wave(1, 0, Single.NaN)))
        Assert.True(Double.IsNaN(noSample.Data))
        Assert.False(IsValid(average, noSample))
    End Sub

    <Fact>
    Public Sub IntervalAlgorithms_FindFwhmWholeWaveAndMainSignal()
        ' Maximum 10 smoothed 1-2-3-2-1: 70 / 9; samples from index 3 to 7 reach half of it.
        Dim peak = New WaveAlgorithmInput(Wave(0.1, 1.0, 0, 0, 1, 4, 8, 10, 8, 4, 1, 0, 0))
        ' The maximum algorithm supplies the peak that the half level is taken from.
        Dim fwhm As New WaveFWHMIntervalAlgorithm(New WaveMaxValueAlgorithm())
        Dim interval = fwhm.Calculate(peak)
        ' The wave starts at 1.0 s with 0.1 s spacing, so index 3 lies at 1.3 s and index 7 at 1.7
        ' s.
        Assert.Equal(1.3, interval.Data.StartTimeInSeconds, 9)
        Assert.Equal(1.7, interval.Data.StopTimeInSeconds, 9)
        Assert.True(IsValid(fwhm, interval))
        ' A flat wave of 3, 3, 3 is expected to give an interval that is not valid.
        Assert.False(IsValid(fwhm, fwhm.Calculate(New WaveAlgorithmInput(Wave(0.1, 0, 3, 3, 3)))))

        ' The full interval runs from the first sample at 1.0 s to the last at 1.0 + 10 * 0.1 =
        ' 2.0 s.
        Dim full = New FullIntervalAlgorithm().Calculate(peak)
        Assert.Equal(1.0, full.Data.StartTimeInSeconds, 9)
        Assert.Equal(2.0, full.Data.StopTimeInSeconds, 9)

        Dim mainSignal As New MainSignalIntervalAlgorithm()
        ' The times are passed as 0.7 and then 0.2. The asserts show that the smaller one becomes
        ' the start, so input order does not matter.
        Dim twoTimes As New SeveralItemsAlgorithmInput(Of ValueOfDouble)({Seconds(0.7), Seconds(0.2)})
        Assert.True(mainSignal.CanCalculate(twoTimes))
        Dim main = mainSignal.Calculate(twoTimes)
        Assert.Equal(0.2, main.Data.StartTimeInSeconds)
        Assert.Equal(0.7, main.Data.StopTimeInSeconds)
        Assert.True(IsValid(mainSignal, main))
        ' With a single time, the interval starts at 0 s and ends at that time.
        Dim oneTime = mainSignal.Calculate(New SeveralItemsAlgorithmInput(Of ValueOfDouble)({Seconds(0.5)}))
        Assert.Equal(0.0, oneTime.Data.StartTimeInSeconds)
        Assert.Equal(0.5, oneTime.Data.StopTimeInSeconds)
        ' A volt value is rejected, so only second-valued inputs are accepted.
        Assert.False(mainSignal.CanCalculate(New SeveralItemsAlgorithmInput(Of ValueOfDouble)({New ValueOfDouble(0.5, 4, StandardUnits.Volt)})))
    End Sub

    <Fact>
    Public Sub PulseAlgorithms_MeasureASquareWave()
        ' Ten pulses of 40 samples every 100 ms. The 19-sample filter widens each run to
        ' 7 samples before and after the pulse, so each zero range spans 54 samples.
        Dim input = PulseInput(SquareWave(10, 10), 1.0)
        Dim detection As New PulseDetectionAlgorithm()
        Dim period As New PulsePeriodDurationAlgorithm(detection)
        Dim width As New PulseAverageWidthAlgorithm(detection)

        Assert.Equal(10, New PulseCountAlgorithm(detection).Calculate(input).Data)
        ' Pulses start every 100 samples of 1 ms, so the period is 0.1 s.
        Assert.Equal(0.1, period.Calculate(input).Data, 9)
        ' The frequency is 1 / 0.1 s = 10, checked to six digits.
        Assert.Equal(10.0, New PulseFrequencyAlgorithm(period).Calculate(input).Data, 6)
        ' The expected width of 0.054 s is the 54-sample span at 1 ms. The duration on the next
        ' line, 0.04 s, is the 40 samples at level.
        Assert.Equal(0.054, width.Calculate(input).Data, 9)
        Assert.Equal(0.04, New PulseAverageDurationAlgorithm(detection).Calculate(input).Data, 9)
        ' The duty cycle is width over period: 0.054 / 0.1 = 0.54.
        Assert.Equal(0.54, New PulseDutyCycleAlgorithm(width, period).Calculate(input).Data, 9)
        ' Every pulse sample is 10, so both the average maximum and the average value are 10.
        Assert.Equal(10.0, New PulseAverageMaxValueAlgorithm(detection).Calculate(input).Data, 9)
        Assert.Equal(10.0, New PulseAverageValueAlgorithm(detection).Calculate(input).Data, 9)
        ' 40 samples of 10 inside each pulse, nothing between: 400 * 1 ms.
        Assert.Equal(0.4, New PulseAverageIntegralAlgorithm(detection, VoltTranslator()).Calculate(input).Data, 9)
        ' All ten detected pulses are kept as typical here.
        Assert.Equal(10, New PulseTypicalDetectionAlgorithm(detection).Calculate(input).Data.Pulses.Count)
    End Sub

    <Fact>
    Public Sub PulseAverages_ReadTheMeasuredWaveAtTheMainSignalInterval()
        ' Detection runs on the trigger wave cut at 0.21 s; the measured wave (level 20) is
        ' read at the same samples, 210 further on.
        Dim interval As New ValueOfTimeInterval(New TimeIntervalData(0.21, 0.999), 3, StandardUnits.Second)
        ' The trigger has level 10, and the window runs from 0.21 s to 0.999 s.
        Dim input = PulseInput(SquareWave(10, 20), 1.0, SquareWave(10, 10), interval)
        Dim detection As New PulseDetectionAlgorithm()

        ' Pulses start at 30, 130, 230, ..., 930 ms. The first two begin before 0.21 s, which
        ' leaves the eight starting from 230 ms through 930 ms.
        Assert.Equal(8, New PulseCountAlgorithm(detection).Calculate(input).Data)
        ' The averages come out at 20, the measured wave's level, not the trigger's 10.
        Assert.Equal(20.0, New PulseAverageMaxValueAlgorithm(detection).Calculate(input).Data, 9)
        Assert.Equal(20.0, New PulseAverageValueAlgorithm(detection).Calculate(input).Data, 9)
        ' Each pulse gives 40 samples * 20 * 1 ms = 0.8, twice the 0.4 of the level-10 test.
        Assert.Equal(0.8, New PulseAverageIntegralAlgorithm(detection, VoltTranslator()).Calculate(input).Data, 9)
    End Sub

    <Fact>
    Public Sub Calculator_RunsFactoriesInOrderAndPassesEarlierResults()
        ' Four fresh types: the threshold, the two times of the main-signal interval, and the
        ' interval that the first factory writes.
        Dim thresholdType = NewItemType(), startType = NewItemType(), stopType = NewItemType(), intervalType = NewItemType()
        Dim measurement As New SingleMeasurement()
        Add(measurement, WaveType, SquareWave(10, 10))
        Add(measurement, thresholdType, New ValueOfDouble(1.0, 3, StandardUnits.Volt))
        Add(measurement, startType, Seconds(0.21))
        Add(measurement, stopType, Seconds(0.999))

        ' The first factory collects the start and stop seconds into one input and files the
        ' main-signal interval under intervalType.
        Configuration.Algorithms.Add(New MeasurementItemFromAlgorithmFactory(New MainSignalIntervalAlgorithm(), intervalType,
            New SeveralItemsAlgorithmInputFactory(Of ValueOfDouble)(New FilterInputIncludeItemTypes(startType, stopType))))
        ' The second factory filters the measured wave, the threshold and the interval by item
        ' type, and the trigger wave by item type and Sensor. The measurement has no intervalType
        ' item of its own, so that filter can only find the first factory's result, and the
        ' factories must run in the order added.
        Configuration.Algorithms.Add(New MeasurementItemFromAlgorithmFactory(New PulseCountAlgorithm(New PulseDetectionAlgorithm()), ResultType,
            New TriggerWaveAndDoubleAlgorithmInputFactory(New FilterInputIncludeItemTypes(WaveType), New FilterInputIncludeItemTypes(thresholdType),
                                                          New FilterInputIncludeItemTypes(intervalType), New FilterInputForItemTypeAndSensorType(WaveType, Sensor))))

        ' The wave items are passed as the items the calculation starts from.
        Dim waves = measurement.MeasurementItemCollection(WaveType)
        Dim results = MeasurementCalculator.CalculateAlgorithmResults(measurement, waves, Configuration)

        Assert.Equal(2, results.Count)
        ' Results come back in factory order: the interval first, then the pulse count.
        Dim interval = DirectCast(results(0).Result, ValueOfTimeInterval)
        Assert.Equal(intervalType, results(0).IdentifierTriple.ItemType)
        Assert.Equal(0.21, interval.Data.StartTimeInSeconds)
        Assert.Equal(0.999, interval.Data.StopTimeInSeconds)
        ' Only the 8 pulses inside the interval computed first are counted.
        Assert.Equal(ResultType, results(1).IdentifierTriple.ItemType)
        ' The sensor type comes from the wave item, which Add filed under Sensor.
        Assert.Equal(Sensor, results(1).IdentifierTriple.SensorType)
        Assert.Equal(8, DirectCast(results(1).Result, ValueOfInteger).Data)
        Assert.True(results.All(Function(r) r.MeasurementItemHealth = MeasurementHealth.Ok))
    End Sub

    <Fact>
    Public Sub Recalculator_ReplacesResultsAndRecordsTheOldValues()
        Dim measurement As New SingleMeasurement()
        ' The samples 1, 7, 3 give a maximum of 7.
        Add(measurement, WaveType, Wave(1, 0, 1, 7, 3))
        ' A stale result of 1.0 already sits under ResultType before recalculation.
        Add(measurement, ResultType, New ValueOfDouble(1.0, 4, StandardUnits.Volt))
        Configuration.Algorithms.Add(Factory(New WaveMaxValueAlgorithm(), ResultType, WaveType))
        ' The old value is captured before Recalculate so the test can check afterwards that it
        ' was detached.
        Dim replaced = DirectCast(ValueOf(measurement, ResultType), ValueOfDouble)

        ' Recalculate runs Configuration's factories again. ValueOf's Single then finds exactly
        ' one ResultType item, holding the new maximum.
        MeasurementRecalculator.Recalculate(measurement, Configuration)

        Assert.Equal(7.0, DirectCast(ValueOf(measurement, ResultType), ValueOfDouble).Data)
        ' The replaced item no longer reports result changes to the collection.
        Dim reported = 0
        ' The handler is attached only after recalculation, so it counts only events raised by the
        ' following SetData.
        AddHandler measurement.MeasurementItemCollection.AnyPropertyInAnyMeasurementItemResultChanged, Sub(sender, e) reported += 1
        replaced.SetData(2.0)
        Assert.Equal(0, reported)
        ' The recalculation also leaves a non-empty string under the internal appendix item type.
        Dim appendix = TryCast(ValueOf(measurement, StandardItemTypes.InternalAppendix), ValueOfString)
        Assert.NotNull(appendix)
        Assert.False(String.IsNullOrEmpty(appendix.Data))
    End Sub

    ' Wave 0..10 at 0.25 s, a 2.5 s duration, an item to copy and an average over the waves;
    ' the window 0.5..1.25 s holds the samples 2, 3, 4, 5.
    Private Function RoiOriginal() As SingleMeasurement
        ' Items of CopyType are carried into the ROI measurement unchanged.
        Configuration.Copies.Add(CopyType)
        ' The average is recomputed on the ROI window.
        Configuration.Algorithms.Add(Factory(New WaveAverageAlgorithm(), ResultType, WaveType))
        Dim measurement As New SingleMeasurement()
        ' Eleven samples, 0..10 at 0.25 s, span 0 to 2.5 s, matching the duration item.
        Add(measurement, WaveType, Wave(0.25, 0, 0, 1, 2, 3, 4, 5, 6, 7, 8, 9, 10))
        Add(measurement, Configuration.DurationItemType, Seconds(2.5))
        Add(measurement, CopyType, New ValueOfString("copied"))
        Return measurement
    End Function

    <Fact>
    Public Sub CreateFromRoi_BuildsAVirtualMeasurementOfTheWindow()
        Dim original = RoiOriginal()

        ' The window runs from 0.5 s to 1.25 s.
        Dim roi = New MeasurementExtractor(original, Configuration).CreateFromRoi(0.5, 1.25)

        ' (2 + 3 + 4 + 5) / 4 = 3.5.
        Assert.Equal(3.5, DirectCast(ValueOf(roi, ResultType), ValueOfDouble).Data, 9)
        ' The wave item in the ROI measurement still holds all 11 samples, while the average above
        ' covers only the window.
        Assert.Equal(11, DirectCast(ValueOf(roi, WaveType), ValueOfWave).Data.Wave.Length)
        Assert.Equal("copied", DirectCast(ValueOf(roi, CopyType), ValueOfString).Data)
        ' The duration is rewritten as 1.25 - 0.5 = 0.75 s.
        Assert.Equal(0.75, DirectCast(ValueOf(roi, Configuration.DurationItemType), ValueOfDouble).Data, 9)
        ' The ROI measurement records its window bounds and a virtual flag.
        Assert.Equal(0.5, DirectCast(ValueOf(roi, StandardItemTypes.VirtualMeasurementExtractionStartTime), ValueOfDouble).Data)
        Assert.Equal(1.25, DirectCast(ValueOf(roi, StandardItemTypes.VirtualMeasurementExtractionEndTime), ValueOfDouble).Data)
        Assert.True(DirectCast(ValueOf(roi, StandardItemTypes.VirtualMeasurementFlag), ValueOfBoolean).Data)
        ' The ROI links back to the original through the original's MeasurementId.
        Dim originalId = DirectCast(ValueOf(original, StandardItemTypes.MeasurementId), ValueOfMeasurementId).Data.Id
        Assert.Equal(originalId, DirectCast(ValueOf(roi, StandardItemTypes.MeasurementLink), ValueOfMeasurementId).Data.Id)
    End Sub

    <Fact>
    Public Sub ProfileRois_ExtractEachRoiWithAPositiveDuration()
        Dim original = RoiOriginal()
        ' A fresh flag type and three item types each for ROI 1 and ROI 2; ROI 3's types stay
        ' Empty.
        Configuration.HasProfileRoiItemType = NewItemType()
        Configuration.StartTimeRoi1ItemType = NewItemType() : Configuration.EndTimeRoi1ItemType = NewItemType() : Configuration.DurationRoi1ItemType = NewItemType()
        Configuration.StartTimeRoi2ItemType = NewItemType() : Configuration.EndTimeRoi2ItemType = NewItemType() : Configuration.DurationRoi2ItemType = NewItemType()
        Dim mappedType = NewItemType()
        ' The map files the CopyType item under mappedType in each extracted ROI.
        Configuration.RoiMap.Add((CopyType, mappedType))
        Add(original, Configuration.HasProfileRoiItemType, New ValueOfBoolean(True))
        Add(original, Configuration.StartTimeRoi1ItemType, Seconds(0.5))
        Add(original, Configuration.EndTimeRoi1ItemType, Seconds(1.25))
        Add(original, Configuration.DurationRoi1ItemType, Seconds(0.75))
        ' ROI 2 has a duration of 0 and is skipped; ROI 3 is absent.
        Add(original, Configuration.StartTimeRoi2ItemType, Seconds(1.0))
        Add(original, Configuration.EndTimeRoi2ItemType, Seconds(1.0))
        Add(original, Configuration.DurationRoi2ItemType, Seconds(0))

        ' ToList runs the enumeration once so the count and the items can be checked.
        Dim rois = New ProfileWithRoiMeasurementExtractor(Configuration).CreateRoiMeasurements(original).ToList()

        Assert.Equal(1, rois.Count)
        ' ROI 1 has the same window as the CreateFromRoi test, so its average is again 3.5.
        Assert.Equal(3.5, DirectCast(ValueOf(rois(0), ResultType), ValueOfDouble).Data, 9)
        Assert.Equal("copied", DirectCast(ValueOf(rois(0), mappedType), ValueOfString).Data)

        ' Without any of the flags no ROI is extracted.
        Configuration.HasProfileRoiItemType = NewItemType()
        ' The measurement still holds the True flag under the old type, but the configuration now
        ' points to a type that has no item.
        Assert.Empty(New ProfileWithRoiMeasurementExtractor(Configuration).CreateRoiMeasurements(original))
    End Sub

    <Fact>
    Public Sub Factory_MarksInvalidResultsFaultedAndSkipsInputsItCannotCalculate()
        Dim measurement As New SingleMeasurement()
        ' The first wave is empty and filed under Sensor; the second holds 4 and 2 under the empty
        ' sensor type.
        Dim waves = {New MeasurementItem(Wave(1, 0), New MeasurementItemIdentifierTriple(WaveType, Sensor, StandardDeviceTypes.Empty)),
                     New MeasurementItem(Wave(1, 0, 4, 2), New MeasurementItemIdentifierTriple(WaveType, StandardSensorTypes.EmptySensor, StandardDeviceTypes.Empty))}

        ' No other items are passed, and both waves match the WaveType filter.
        Dim results = Factory(New WaveMaxValueAlgorithm(), ResultType, WaveType).MakeResults(measurement, New MeasurementItem() {}, waves)

        Assert.Equal(2, results.Count)
        ' The empty wave yields NaN, which is not valid. Its item is still returned, but marked
        ' Faulted.
        Assert.Equal(MeasurementHealth.Faulted, results(0).MeasurementItemHealth)
        Assert.True(Double.IsNaN(DirectCast(results(0).Result, ValueOfDouble).Data))
        Assert.Equal(MeasurementHealth.Ok, results(1).MeasurementItemHealth)
        ' The result takes ResultType but keeps the sensor and device types of the wave it came
        ' from.
        Assert.Equal(New MeasurementItemIdentifierTriple(ResultType, StandardSensorTypes.EmptySensor, StandardDeviceTypes.Empty), results(1).IdentifierTriple)

        ' The integral has no translation for Volt, so no input is calculated.
        Dim noTranslation As New Dictionary(Of AtomUnit, AtomUnit) From {{StandardUnits.Second, StandardUnits.Second}}
        Assert.Empty(Factory(New WaveIntegralAlgorithm(noTranslation), ResultType, WaveType).MakeResults(measurement, New MeasurementItem() {}, waves))

        ' An input of another type is rejected by the type gate.
        Dim other As New SeveralItemsAlgorithmInput(Of ValueOfDouble)({Seconds(1)})
        Dim max As New WaveMaxValueAlgorithm()
        ' For a non-wave input, the wave algorithm reports that it cannot calculate, returns
        ' Nothing and gives the Empty unit, all without throwing.
        Assert.False(max.CanCalculate(other))
        Assert.Null(max.Calculate(other))
        Assert.True(StandardUnits.Empty.Equals(max.GetResultUnit(other)))
    End Sub

    <Fact>
    Public Sub PulseDetection_ThresholdOfZeroUsesFivePercentOfTheMean()
        ' Mean of the square wave: 400 samples of 10 in 1000 = 4, so the threshold is 0.2.
        Dim wave = SquareWave(10, 10)
        ' With a threshold of 0, the threshold is derived from the wave's mean.
        Dim dynamic = New PulseDynamicThresholdAlgorithm(New PulseDetectionAlgorithm()).Calculate(PulseInput(wave, 0))
        Assert.Equal(0.2, dynamic.Data, 6)
        ' A nonzero threshold of 1.0 comes back unchanged.
        Dim fixed = New PulseDynamicThresholdAlgorithm(New PulseDetectionAlgorithm()).Calculate(PulseInput(wave, 1.0))
        Assert.Equal(1.0, fixed.Data, 6)
    End Sub

    <Fact>
    Public Sub TypicalPulses_FewerThanFiveGiveNoPulses()
        ' Only four pulses.
        Dim input = PulseInput(SquareWave(4, 10), 1.0)
        Dim typical As New PulseTypicalDetectionAlgorithm(New PulseDetectionAlgorithm())

        ' Four pulses leave the typical list empty, while PulseCount still reports all 4 detected.
        Dim pulses = typical.Calculate(input).Data
        Assert.Empty(pulses.Pulses)
        Assert.Equal(4, pulses.PulseCount)
        ' The width is built on the typical pulses, so it has none to average and its result is
        ' not valid.
        Dim width As New PulseAverageWidthAlgorithm(typical)
        Assert.False(IsValid(width, width.Calculate(input)))
        ' The same measured wave with another trigger wave gives that trigger wave's pulses.
        Assert.Equal(10, typical.Calculate(PulseInput(input.Wave, 1.0, SquareWave(10, 10))).Data.PulseCount)
    End Sub

End Class

