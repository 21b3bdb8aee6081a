Imports Obdedex.MeasurementFramework
Imports Obdedex.MeasurementFramework.Measurement
Imports Obdedex.MeasurementFramework.Types
Imports Obdedex.MeasurementFramework.Units
Imports Obdedex.MeasurementFramework.Values

Namespace Obdedex.MeasurementFramework.Tests

    ''' <summary>
    ''' Units and prefixes, unit conversion, typed values and waves, cutting waves and the internal
    ''' appendix table.
    ''' </summary>
    Public Class UnitsAndValuesTests

        ''' <summary>
        ''' The same fixture triple is used as in the other test class.
        ''' </summary>
        Private Shared Function DoseTriple() As MeasurementItemIdentifierTriple
            Return New MeasurementItemIdentifierTriple(StandardItemTypes.Dose, StandardSensorTypes.DeviceInfo, StandardDeviceTypes.Empty)
        End Function

        ' --- Jobs ---

        <Fact>
        Public Sub UnitSymbols_ShowThePrefixAndTheExponents()
            ' The symbol joins the prefix symbol to the unit symbol: k + g gives kg.
            Assert.Equal("kg", StandardUnits.Kilogram.SymbolForPrefixAndUnit())
            ' An exponent of 1 is shown bare. A negative exponent moves the unit behind a slash
            ' with its absolute value as a superscript, so m¹·s⁻² shows as m/s².
            Assert.Equal("m/s²", New Unit(StandardUnits.Meter.ToUnitWithExponent(), StandardUnits.Second.ToUnitWithExponent(-2)).Symbol)
        End Sub

        <Fact>
        Public Sub PrefixForAFactorOf1000_IsKilo()
            ' The argument is a power of ten added to the current prefix: None shifted by 3 gives
            ' 10³, which is Kilo with factor 1000.
            Dim shifted As Prefix = New SIMetricPrefix(MetricPrefix.None).GetPrefixForFactor(3)

            Assert.Equal(New SIMetricPrefix(MetricPrefix.Kilo), shifted)
            Assert.Equal(1000.0, shifted.Factor)
        End Sub

        <Fact>
        Public Sub ConversionUnits_ConvertTheBaseUnitInsideACompoundUnit()
            Dim grayTimesSecond As New Unit(StandardUnits.Gray.ToUnitWithExponent(), StandardUnits.Second.ToUnitWithExponent())
            ' Only the second part is converted: 120 Gy·s divided by 60 s per minute gives 2
            ' Gy·min, and the gray part stays untouched.
            Dim converted As ValueOfDouble = StandardConversionUnits.SecondToMinute.ConvertValue(New ValueOfDouble(120, 3, grayTimesSecond))

            Assert.Equal(2.0, converted.Data, 10)
            Assert.Equal("min", StandardConversionUnits.SecondToMinute.SymbolForPrefixAndUnit())
            ' Only the factor takes the exponent: 3 Gy² = 3 * 100² rad², 2 Gy/s² = 2 * 60² Gy/min².
            Dim squareGray As New Unit(StandardUnits.Gray.ToUnitWithExponent(2))
            Assert.Equal(30000.0, StandardConversionUnits.Rad.ConvertValue(New ValueOfDouble(3, 3, squareGray)).Data, 6)
            Dim grayPerSquareSecond As New Unit(StandardUnits.Gray.ToUnitWithExponent(), StandardUnits.Second.ToUnitWithExponent(-2))
            Assert.Equal(7200.0, StandardConversionUnits.SecondToMinute.ConvertValue(New ValueOfDouble(2, 3, grayPerSquareSecond)).Data, 6)
        End Sub

        <Fact>
        Public Sub Values_CloneEqualsTheOriginalAndEqualityIsSymmetric()
            Dim original As New ValueOfDouble(1.5, 3, StandardUnits.Meter)
            ' Clone must return a new instance that still compares equal to the original.
            Dim copy As ValueBase = original.Clone()

            Assert.NotSame(original, copy)
            Assert.Equal(original, copy)

            ' Equal waves, but only one has an altered wave that differs from its data.
            Dim plain As New ValueOfWave(New WaveData(New Single() {1, 2}, 0, 1), 3, StandardUnits.Gray)
            Dim altered As New ValueOfWave(New WaveData(New Single() {1, 2}, 0, 1), 3, StandardUnits.Gray)
            Dim filtered As New BandwidthFilteredWave(altered.Data)
            ' The filtered samples {1, 1} now differ from the data samples {1, 2}, which is the
            ' only difference between the two waves.
            filtered.SetValues(New Single() {1, 1}, 1, 10)
            altered.AlteredWave = filtered
            ' Both directions are checked so that equality stays symmetric when only one side has
            ' an altered wave.
            Assert.False(altered.Equals(plain))
            Assert.False(plain.Equals(altered))
        End Sub

        <Fact>
        Public Sub ValueOfWave_GetValueByTime_ReturnsTheNearestSample()
            ' Four samples start at time 10 with a 0.5 interval, so they sit at 10, 10.5, 11 and
            ' 11.5.
            Dim wave As New ValueOfWave(New WaveData(New Single() {1, 2, 3, 4}, 10, 0.5), 3, StandardUnits.Gray)

            ' 11.1 is nearest to 11, the third sample, whose value is 3. Time 20 lies past the
            ' last sample and gives NaN.
            Assert.Equal(3.0, wave.GetValueByTime(11.1))
            Assert.True(Double.IsNaN(wave.GetValueByTime(20)))
        End Sub

        <Fact>
        Public Sub WaveCutter_KeepsTheSamplesOfTheWindow()
            ' The sample values are 0 to 9 with a 0.5 interval from time 0, so sample i lies at
            ' time 0.5·i.
            Dim samples As Single() = Enumerable.Range(0, 10).Select(Function(i) CSng(i)).ToArray()
            Dim item As New MeasurementItem(New ValueOfWave(New WaveData(samples, 0, 0.5), 3, StandardUnits.Gray), DoseTriple())

            ' Both window ends are inclusive: times 1.0, 1.5, 2.0 and 2.5 are samples 2 to 5. The
            ' cut wave keeps the interval and starts at the window start.
            Dim cut As MeasurementItem = WaveCutter.Cut(item, 1.0, 2.5)
            Dim cutWave As WaveData = DirectCast(cut.Result, ValueOfWave).Data

            Assert.Equal(New Single() {2, 3, 4, 5}, cutWave.Wave)
            Assert.Equal(1.0, cutWave.StartTime)
            Assert.Equal(0.5, cutWave.SampleInterval)
            ' Cutting builds a new item, and the source item's wave keeps all ten samples.
            Assert.Equal(10, DirectCast(item.Result, ValueOfWave).Data.Wave.Length)
        End Sub

        <Fact>
        Public Sub InternalAppendix_ListsOriginalAndUpdatedValuesWithUnits()
            Dim original As New MeasurementItem(New ValueOfDouble(3, 3, StandardUnits.Gray), DoseTriple())
            Dim updated As New MeasurementItem(New ValueOfDouble(4, 3, StandardUnits.Gray), DoseTriple())

            Dim table As String = InternalAppendixBuilder.GetAppendix(New List(Of Tuple(Of MeasurementItem, MeasurementItem)) From {Tuple.Create(original, updated)})

            ' Empty entries are dropped, so a trailing newline does not add a line to the count.
            Dim lines As String() = table.Split(New String() {Environment.NewLine}, StringSplitOptions.RemoveEmptyEntries)
            Assert.Equal("Identifier;Original;OriginalUnit;Updated;UpdatedUnit", lines(0))
            ' The identifier joins device, item and sensor labels with slashes, and each value is
            ' followed by its unit symbol, separated by semicolons.
            Assert.Equal("DeviceTypeEmpty/Dose/DeviceInfo;3;Gy;4;Gy", lines(1))
            ' The table holds only the header and one row per pair.
            Assert.Equal(2, lines.Length)
        End Sub

        ' --- Rules and error paths ---

        <Fact>
        Public Sub AtomUnit_ZeroExponentThrows()
            ' An exponent of zero is rejected, since the unit would vanish from a compound unit.
            Assert.Throws(Of ArgumentException)(Function() StandardUnits.Meter.ToUnitWithExponent(0))
        End Sub

        <Fact>
        Public Sub Prefix_ShiftToAnUndefinedPowerThrows()
            ' The prefix is built through Activator, which wraps the constructor's exception.
            Dim thrown = Assert.Throws(Of Reflection.TargetInvocationException)(Function() New SIMetricPrefix(MetricPrefix.Kilo).GetPrefixForFactor(1))
            ' Kilo shifted by one power gives 10⁴, which has no metric prefix, so the constructor
            ' refuses it.
            Assert.IsType(Of ArgumentException)(thrown.InnerException)
        End Sub

        <Fact>
        Public Sub EmptyPrefix_KeepsTheUnitSymbol()
            ' The empty prefix adds nothing, so the symbol is the unit symbol alone.
            Assert.Equal("cts", New AtomUnit("Counts", "cts", Prefix.Empty()).SymbolForPrefixAndUnit())
        End Sub

        <Fact>
        Public Sub TimePrefix_PositiveValuesReplaceTheUnitSymbol_OthersArePowersOfTen()
            ' A positive time prefix such as Hour is a whole unit replacing "s", with factor 3600.
            ' Milli is an ordinary power of ten, compared to 12 decimals.
            Assert.True(New SITimePrefix(TimePrefix.Hour).PrefixReplacesUnitSymbol)
            Assert.Equal(3600.0, New SITimePrefix(TimePrefix.Hour).Factor)
            Assert.False(New SITimePrefix(TimePrefix.Milli).PrefixReplacesUnitSymbol)
            Assert.Equal(0.001, New SITimePrefix(TimePrefix.Milli).Factor, 12)
        End Sub

        <Fact>
        Public Sub WaveData_MinAndMaxFollowAWaveChange()
            Dim filtered As New BandwidthFilteredWave(New WaveData(New Single() {1, 2, 3}, 0, 1))
            ' Min and max come from the samples set here, not from the source wave.
            filtered.SetValues(New Single() {5, 7, 9}, 1, 10)
            Assert.Equal(5.0, filtered.MinValue)
            Assert.Equal(9.0, filtered.MaxValue)

            ' A second SetValues must recompute both bounds, not keep the earlier 5 and 9.
            filtered.SetValues(New Single() {-2, 0, 4}, 1, 10)

            Assert.Equal(-2.0, filtered.MinValue)
            Assert.Equal(4.0, filtered.MaxValue)
        End Sub

    End Class

End Namespace
