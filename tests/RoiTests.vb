Imports Obdedex.MeasurementFramework.Formats
Imports Obdedex.MeasurementFramework.Formats.Rendering.ROI.RoiValuesCalculator
Imports Obdedex.MeasurementFramework.Measurement
Imports Obdedex.MeasurementFramework.Types
Imports Obdedex.MeasurementFramework.Units
Imports Obdedex.MeasurementFramework.Values

Namespace Obdedex.MeasurementFramework.Tests

    ''' <summary>
    ''' Tests the time-range gate that cuts wave items, the ROI calculators that run on the cut
    ''' waves, and the item types those calculators give their results.
    ''' </summary>
    Public Class RoiTests

#Region "Helpers"

        ''' <summary>
        ''' Shared fields initialize in declaration order. Labels must stay above Sensor and the
        ''' item types, or it would still be Nothing when their initializers call
        ''' Labels.LabelResource.
        ''' </summary>
        Private Shared ReadOnly Labels As FixedLabelResourceManager = CreateLabels()
        ''' <summary>
        ''' A fresh Guid on each run. Every test item uses this single sensor, and the results are
        ''' expected to keep it.
        ''' </summary>
        Private Shared ReadOnly Sensor As New SensorType(Guid.NewGuid(), Labels.LabelResource("RoiTestSensor"))

        Private Shared Function CreateLabels() As FixedLabelResourceManager
            Dim manager As New FixedLabelResourceManager()
            ' Of the four strings, only the third differs from the long label in the dose-rate
            ' entry ("DR"). The short label "Max. DR" expected in the item-type test shows that
            ' the short form is built from it.
            manager.AddOrSetLabel("RoiTestSensor", "Sensor", "Sensor", "Sensor", "Sensor")
            manager.AddOrSetLabel("RoiTestDoseRate", "Dose rate", "Dose rate", "DR", "Dose rate")
            manager.AddOrSetLabel("RoiTestTubeVoltage", "Tube voltage", "Tube voltage", "kV", "Tube voltage")
            Return manager
        End Function

        Private Shared ReadOnly DoseRateType As New ItemType(Guid.NewGuid(), Labels.LabelResource("RoiTestDoseRate"))
        Private Shared ReadOnly TubeVoltageType As New ItemType(Guid.NewGuid(), Labels.LabelResource("RoiTestTubeVoltage"))

        Private Shared Function WaveItem(itemType As ItemType, unit As AtomUnit, sampleInterval As Double, ParamArray samples As Single()) As MeasurementItem
            ' The WaveData arguments are the samples, a start time of 0 and the sample interval,
            ' so sample i lies at i * sampleInterval seconds.
            Dim wave As New ValueOfWave(New WaveData(samples, 0, sampleInterval), 4, unit)
            Return New MeasurementItem(wave, New MeasurementItemIdentifierTriple(itemType, Sensor, StandardDeviceTypes.Empty))
        End Function

        ''' <summary>
        ''' 1 ms sampling, a pulse of 40 samples at the level every 100 samples.
        ''' </summary>
        Private Shared Function SquareWaveItem(itemType As ItemType, unit As AtomUnit, level As Single) As MeasurementItem
            ' 1000 samples at 1 ms cover 1 s. Indices 30 to 69 of each 100-sample block carry the
            ' level and the rest stay 0, which gives 10 pulses with a period of 0.1 s and 0.04 s
            ' on.
            Dim samples(999) As Single
            For k = 0 To 9
                For i = 30 To 69
                    samples(k * 100 + i) = level
                Next
            Next
            Return WaveItem(itemType, unit, 0.001, samples)
        End Function

        Private Shared Function Cut(startTime As Double, endTime As Double, ParamArray items As MeasurementItem()) As List(Of MeasurementItem)
            ' Each item gets its own gate over the same range, and the output keeps the input
            ' order, so the results later list dose rate before voltage.
            Return items.Select(Function(i) New WaveMeasurementItemTimeRangeGate(i).GetConstrictedWaveItem(startTime, endTime)).ToList()
        End Function

        ''' <summary>
        ''' Runs the calculators as RoiAsyncRunner does, without formatting, and returns each
        ''' result's value by the source wave's item type and the result label.
        ''' </summary>
        Private Shared Function Run(calculators As IEnumerable(Of RoiAlgorithmCalculator), cuttedWaves As List(Of MeasurementItem)) As List(Of MeasurementItem)
            ' Each factory receives the results gathered so far and the cut waves, and its output
            ' is appended in calculator order. The item-type test relies on that order when it
            ' compares results by index.
            Dim results As New List(Of MeasurementItem)
            For Each calculator In calculators
                results.AddRange(calculator.Factory.MakeResults(Nothing, results, cuttedWaves))
            Next
            Return results
        End Function

        Private Shared Function ValueFor(results As IEnumerable(Of MeasurementItem), source As ItemType, label As String) As Object
            ' The match is a result whose item type has the source type as Category and the label
            ' "<result label> <source label>", for example "Maximum" and "Dose rate" give "Maximum
            ' Dose rate". Single throws on zero or several matches, so each lookup also checks
            ' uniqueness.
            Return results.Single(Function(r) r.IdentifierTriple.ItemType.Category.Equals(source) AndAlso
                                              r.IdentifierTriple.ItemType.LabelResource.Label = label & " " & source.LabelResource.Label).Result.Data
        End Function

#End Region

        <Fact>
        Public Sub TimeRangeGate_CutsAWaveItemAndPassesOtherItems()
            ' Ten samples 0 to 9 at 0.1 s, so the sample at i * 0.1 s has the value i.
            Dim source = WaveItem(DoseRateType, StandardUnits.GrayPerSecond, 0.1, 0, 1, 2, 3, 4, 5, 6, 7, 8, 9)

            ' 0.25 s to 0.62 s holds the samples at 0.3 to 0.6 s.
            Dim cut = New WaveMeasurementItemTimeRangeGate(source).GetConstrictedWaveItem(0.25, 0.62)
            Dim cutWave = DirectCast(cut.Result, ValueOfWave)
            Assert.Equal(New Single() {3, 4, 5, 6}, cutWave.Data.Wave)
            ' The cut starts at the requested 0.25 s, not at 0.3 s where its first sample lies,
            ' while the interval stays 0.1 s.
            Assert.Equal(0.25, cutWave.Data.StartTime)
            Assert.Equal(0.1, cutWave.Data.SampleInterval)
            Assert.True(cut.IdentifierTriple.Equals(source.IdentifierTriple))
            ' The source still has its 10 samples, so the gate returns a new item and leaves the
            ' original wave alone.
            Assert.Equal(10, DirectCast(source.Result, ValueOfWave).Data.Wave.Length)

            ' Beyond the recording the range is clamped; a range on a single sample is empty.
            Dim beyond = DirectCast(New WaveMeasurementItemTimeRangeGate(source).GetConstrictedWaveItem(-1, 20).Result, ValueOfWave)
            ' The range -1 to 20 is clamped to the recording, which keeps all 10 samples and the
            ' start time 0.0.
            Assert.Equal(10, beyond.Data.Wave.Length)
            Assert.Equal(0.0, beyond.Data.StartTime)
            Dim onSample = DirectCast(New WaveMeasurementItemTimeRangeGate(source).GetConstrictedWaveItem(0.3, 0.3).Result, ValueOfWave)
            Assert.Empty(onSample.Data.Wave)

            Dim number As New MeasurementItem(New ValueOfDouble(1, 3, StandardUnits.Second), source.IdentifierTriple)
            ' An item without a wave is passed through as the same instance, not as a copy.
            Assert.Same(number, New WaveMeasurementItemTimeRangeGate(number).GetConstrictedWaveItem(0, 1))
        End Sub

        <Fact>
        Public Sub RoiCalculators_ComputeTheValuesOfTheCutWaves()
            Dim builder As New RoiAlgorithmCalculatorBuilder()
            Dim target As New ObservableFormattedMeasurementItemCollection()
            Dim doseRate = WaveItem(DoseRateType, StandardUnits.GrayPerSecond, 0.1, 0, 1, 2, 3, 4, 5, 6, 7, 8, 9)
            Dim voltage = WaveItem(TubeVoltageType, StandardUnits.Volt, 0.1, 9, 8, 7, 6, 5, 4, 3, 2, 1, 0)
            ' Cutting 0.2 to 0.5 s leaves four samples per wave, starting with the sample at 0.2
            ' s.
            Dim cuttedWaves = Cut(0.2, 0.5, doseRate, voltage)

            Dim calculators = builder.GetAverageCalculators(target).
                Concat(builder.GetIntegralCalculators(target)).
                Concat(builder.GetValueAtBeginCalculators(target)).
                Concat(builder.GetValueAtEndCalculators(target)).
                Concat(builder.GetValueMinCalculators(target)).
                Concat(builder.GetValueMaxCalculators(target)).ToList()
            ' Six calculator groups are run over two waves; the expected count of 11 follows from
            ' integral giving one result and the other five groups giving two each.
            Dim results = Run(calculators, cuttedWaves)

            ' Dose rate 2, 3, 4, 5 at 0.1 s; voltage 7, 6, 5, 4.
            Assert.Equal(3.5, CDbl(ValueFor(results, DoseRateType, "Average")), 6)
            ' Trapezoids over 0.1 s steps: ((2 + 5) / 2 + 3 + 4) * 0.1 = 1.05, where a plain sum
            ' of 14 * 0.1 would give 1.4.
            Assert.Equal(1.05, CDbl(ValueFor(results, DoseRateType, "Integral")), 6)
            Assert.Equal(2.0, CDbl(ValueFor(results, DoseRateType, "Begin")))
            Assert.Equal(5.0, CDbl(ValueFor(results, DoseRateType, "End")))
            Assert.Equal(2.0, CDbl(ValueFor(results, DoseRateType, "Minimum")))
            Assert.Equal(5.0, CDbl(ValueFor(results, DoseRateType, "Maximum")))
            Assert.Equal(7.0, CDbl(ValueFor(results, TubeVoltageType, "Begin")))
            Assert.Equal(4.0, CDbl(ValueFor(results, TubeVoltageType, "Minimum")))

            ' Dose rate integrates to dose; a voltage has no integral.
            Dim integral = results.Single(Function(r) r.IdentifierTriple.ItemType.LabelResource.Label.StartsWith("Integral"))
            ' Gray per second times seconds gives the Gray unit on the integral.
            Assert.True(StandardUnits.Gray.Equals(DirectCast(integral.Result, ValueOfDouble).Unit))
            Assert.Equal(11, results.Count)
            Assert.True(results.All(Function(r) r.MeasurementItemHealth = MeasurementHealth.Ok))
        End Sub

        <Fact>
        Public Sub RoiPulseCalculators_MeasurePulsesAndSplitPeaksByVoltage()
            Dim builder As New RoiAlgorithmCalculatorBuilder()
            Dim target As New ObservableFormattedMeasurementItemCollection()
            ' The range 0 to 1 s takes the whole second, so all 10 pulses are inside the cut.
            Dim cuttedWaves = Cut(0, 1, SquareWaveItem(DoseRateType, StandardUnits.GrayPerSecond, 10),
                                  SquareWaveItem(TubeVoltageType, StandardUnits.Volt, 80))

            ' The threshold 0 makes the detection take 5 % of each wave's mean (0.2 and 1.6). The
            ' smoothed pulse stays above it 9 samples before and after the 40, so each zero range
            ' spans 58 samples.
            Dim pulses = Run(builder.GetPulseCalculators(target), cuttedWaves)
            For Each source In {DoseRateType, TubeVoltageType}
                Assert.Equal(10, CInt(ValueFor(pulses, source, "Pulse count")))
                Assert.Equal(10.0, CDbl(ValueFor(pulses, source, "Pulse frequency")), 6)
                Assert.Equal(0.1, CDbl(ValueFor(pulses, source, "Pulse period")), 9)
                ' Width is the 58-sample zero range at 1 ms, 0.058 s, while the duration below is
                ' the 40 samples at the level, 0.04 s.
                Assert.Equal(0.058, CDbl(ValueFor(pulses, source, "Pulse width")), 9)
                Assert.Equal(0.04, CDbl(ValueFor(pulses, source, "Pulse duration")), 9)
                ' Duty cycle here is width over period: 0.058 / 0.1 = 0.58. Frequency is 1 / 0.1 =
                ' 10.
                Assert.Equal(0.58, CDbl(ValueFor(pulses, source, "Duty cycle")), 9)
            Next

            Dim peaks = Run(builder.GetPeakAverageCalculators(target), cuttedWaves)
            ' The peak average equals the pulse level, 10, and Single shows the voltage wave gets
            ' no plain peak result.
            Assert.Equal(10.0, CDbl(ValueFor(peaks, DoseRateType, "Average peak")), 6)
            Assert.Single(peaks)
            Dim kvPeaks = Run(builder.GetPeakKvAverageCalculators(target), cuttedWaves)
            ' The kV peak result is made only for the voltage wave, so dose rate and voltage peaks
            ' are split between the two calculator groups.
            Assert.Equal(80.0, CDbl(ValueFor(kvPeaks, TubeVoltageType, "Average kV peak")), 6)
            Assert.Single(kvPeaks)
        End Sub

        <Fact>
        Public Sub ItemTypeCacher_GivesOneItemTypePerSourceAndResult()
            ' Two-sample waves are enough here, since only the identity of the result item types
            ' is checked.
            Dim cuttedWaves = Cut(0, 1, WaveItem(DoseRateType, StandardUnits.GrayPerSecond, 0.1, 1, 2),
                                  WaveItem(TubeVoltageType, StandardUnits.Volt, 0.1, 3, 4))
            Dim target As New ObservableFormattedMeasurementItemCollection()

            ' Two updates build new calculators; their results keep the same item types.
            Dim first = Run(New RoiAlgorithmCalculatorBuilder().GetValueMaxCalculators(target), cuttedWaves)
            ' A new builder is used each time, yet the item types are the same instances, so the
            ' cache outlives any single builder.
            Dim second = Run(New RoiAlgorithmCalculatorBuilder().GetValueMaxCalculators(target), cuttedWaves)
            Dim minimum = Run(New RoiAlgorithmCalculatorBuilder().GetValueMinCalculators(target), cuttedWaves)

            ' Index 0 is the dose-rate result and index 1 the voltage result, because Run keeps
            ' the order of the cut waves.
            Assert.Same(first(0).IdentifierTriple.ItemType, second(0).IdentifierTriple.ItemType)
            Assert.Same(first(1).IdentifierTriple.ItemType, second(1).IdentifierTriple.ItemType)
            Assert.False(first(0).IdentifierTriple.ItemType.Equals(first(1).IdentifierTriple.ItemType))
            ' A different result kind (minimum against maximum) on the same source gives a
            ' different item type.
            Assert.False(first(0).IdentifierTriple.ItemType.Equals(minimum(0).IdentifierTriple.ItemType))

            ' The result type sits in a category of its source wave and names it.
            Dim resultType = first(0).IdentifierTriple.ItemType
            Assert.True(resultType.Category.Equals(DoseRateType))
            Assert.Equal("Maximum Dose rate", resultType.LabelResource.Label)
            Assert.Equal("Max. DR", resultType.LabelResource.LabelShort)
            ' The result keeps the source wave's sensor instance.
            Assert.Same(Sensor, first(0).IdentifierTriple.SensorType)
        End Sub

    End Class

End Namespace
