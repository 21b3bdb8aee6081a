Imports System.Globalization
Imports System.Threading
Imports Obdedex.MeasurementFramework
Imports Obdedex.MeasurementFramework.Formats
Imports Obdedex.MeasurementFramework.Measurement
Imports Obdedex.MeasurementFramework.Types
Imports Obdedex.MeasurementFramework.Units
Imports Obdedex.MeasurementFramework.Values

Namespace Obdedex.MeasurementFramework.Tests

    ''' <summary>
    ''' Text formats through the shared format lookup, the numeric text engine (significant digits,
    ''' prefixes, display units, percentage) and the lookup order of FormatDictionary.
    ''' Formatted items are never disposed here: Dispose swaps in FormatEmpty, which needs WPF.
    ''' </summary>
    Public Class FormatTests

        ''' <summary>
        ''' One label manager for the whole class, so the "Probe7" label that
        ''' SensorAndItemType_ShowTheirLabel adds stays in it for any later test that uses this
        ''' instance.
        ''' </summary>
        Private Shared ReadOnly Labels As New FixedLabelResourceManager()

        ''' <summary>
        ''' A triple of new types, so formats stored for it in the shared dictionary touch no
        ''' other test.
        ''' </summary>
        Private Shared Function NewTriple() As MeasurementItemIdentifierTriple
            Return New MeasurementItemIdentifierTriple(
                New ItemType(Guid.NewGuid(), Labels.LabelResource("Item")),
                New SensorType(Guid.NewGuid(), Labels.LabelResource("Sensor")),
                New DeviceType(Guid.NewGuid(), Labels.LabelResource("Device")))
        End Function

        ''' <summary>
        ''' Wraps the result in an item, looks up its format in the shared StandardFormats
        ''' dictionary by that item, and formats it in the given culture. With no triple a fresh one
        ''' is made, so only item-type, unit or standard entries can match, never a triple entry of
        ''' another test.
        ''' </summary>
        Private Shared Function Format(result As ValueBase, Optional triple As MeasurementItemIdentifierTriple = Nothing, Optional culture As CultureInfo = Nothing) As FormattedMeasurementItemForStringRepresentation
            Dim item As New MeasurementItem(result, If(triple, NewTriple()))
            ' The invariant culture is the default so that every expected text below uses a point
            ' as its decimal separator.
            Return StandardFormatFactory.StandardFormats(item).FormatToStringRepresentation(item, If(culture, CultureInfo.InvariantCulture))
        End Function

        ' --- Jobs: one text format each ---

        <Fact>
        Public Sub Numeric_RoundsToSignificantDigitsAndChoosesThePrefix()
            ' 1234.5 V is 1.2345 kV; three significant digits round that to 1.23, with the kilo
            ' prefix moved into the unit text.
            Dim formatted = Format(New ValueOfDouble(1234.5, 3, StandardUnits.Volt))

            Assert.Equal("1.23", formatted.Value)
            Assert.Equal("kV", formatted.Unit)
        End Sub

        <Fact>
        Public Sub Numeric_FixedPrefix_AndFollowsChangesOfTheFormat()
            Dim triple = NewTriple()
            ' The prefix is fixed to milli, so 1.5 V is shown as 1500 mV: the three significant
            ' digits are already covered by the integer part, and no decimals are added.
            Dim numeric As New FormatForValueOfNumeric() With {.ScaleMode = ScaleMode.Fix, .ScaleModeFixPrefix = New SIMetricPrefix(MetricPrefix.Milli)}
            ' Stored under this test's own triple in the shared dictionary, so no other test picks
            ' this format up.
            StandardFormatFactory.StandardFormats.AddOrSet(triple, numeric)

            Dim formatted = Format(New ValueOfDouble(1.5, 3, StandardUnits.Volt), triple)
            Assert.Equal("1500", formatted.Value)
            Assert.Equal("mV", formatted.Unit)

            ' The same formatted object is read again after the format changes; its texts follow
            ' the format object instead of keeping what was computed when it was built.
            numeric.ScaleMode = ScaleMode.Auto
            ' In auto mode 1.5 V needs no prefix and is padded to three significant digits:
            ' "1.50".
            Assert.Equal("1.50", formatted.Value)
            Assert.Equal("V", formatted.Unit)
        End Sub

        <Fact>
        Public Sub Numeric_UsesARegisteredDisplayUnit_AlsoForItemsFormattedBefore()
            ' Four significant digits of 300 give one decimal place: "300.0".
            Dim formatted = Format(New ValueOfDouble(300, 4, StandardUnits.Kelvin))
            Assert.Equal("300.0", formatted.Value)
            Assert.Equal("K", formatted.Unit)

            ' The conversion goes into the shared factory and so affects every Kelvin value in the
            ' process; the Finally block takes it out again.
            StandardFormatFactory.UnitConverconversions.AddOrSet(StandardConversionUnits.Celsius)
            Try
                ' 300 K − 273.15 = 26.85 °C, which is exactly four significant digits. The item
                ' formatted before registration shows the converted value too.
                Assert.Equal("26.85", formatted.Value)
                Assert.Equal("°C", formatted.Unit)
                Assert.Equal("26.85", Format(New ValueOfDouble(300, 4, StandardUnits.Kelvin)).Value)
            Finally
                ' Removing by the original unit restores plain Kelvin display, which the assertion
                ' after the block checks on the old formatted item.
                StandardFormatFactory.UnitConverconversions.RemoveEntriesForOriginalUnit(StandardUnits.Kelvin)
            End Try
            Assert.Equal("K", formatted.Unit)
        End Sub

        <Fact>
        Public Sub Numeric_Percentage_AlsoForItemsFormattedBefore()
            Dim triple = NewTriple()
            Dim numeric As New FormatForValueOfNumeric()
            StandardFormatFactory.StandardFormats.AddOrSet(triple, numeric)
            ' 0.25639 is unitless here, which is the case where percentage display is switched on
            ' below.
            Dim formatted = Format(New ValueOfDouble(0.25639, 3, StandardUnits.Empty), triple)

            ' Percentage is switched on only after the item has been formatted, to show that the
            ' existing formatted item follows the change.
            numeric.UsePercentage = True

            ' 0.25639 × 100 = 25.639; three significant digits give 25.6, and the unit text
            ' becomes "%".
            Assert.Equal("25.6", formatted.Value)
            Assert.Equal("%", formatted.Unit)
        End Sub

        <Fact>
        Public Sub Boolean_ShowsItsData()
            Assert.Equal("True", Format(New ValueOfBoolean(True)).Value)
        End Sub

        <Fact>
        Public Sub DateTime_ShowsItsDataInTheCulture()
            ' The date text follows the thread culture (as SessionToStringTable sets it); the
            ' culture argument is passed the same.
            Dim german = CultureInfo.GetCultureInfo("de-DE")
            ' The thread culture is saved and restored in Finally, because the date text depends
            ' on it and a leftover German culture would change later tests.
            Dim previous = Thread.CurrentThread.CurrentCulture
            Thread.CurrentThread.CurrentCulture = german
            Try
                Dim formatted = Format(New ValueOfDateTime(New Date(2024, 3, 1, 13, 5, 0)), culture:=german)
                ' de-DE gives day.month.year with a 24-hour time: 1 March 2024 13:05 becomes
                ' "01.03.2024 13:05:00".
                Assert.Equal("01.03.2024 13:05:00", formatted.Value)
            Finally
                Thread.CurrentThread.CurrentCulture = previous
            End Try
        End Sub

        <Fact>
        Public Sub SensorAndItemType_ShowTheirLabel()
            ' The label is set before the LabelResource is created, and the expected text below is
            ' this label text.
            Labels.AddOrSetLabel("Probe7", "Probe seven")
            Dim sensor As New SensorType(Guid.NewGuid(), Labels.LabelResource("Probe7"))

            Assert.Equal("Probe seven", Format(New ValueOfSensorType(sensor)).Value)
            ' An item type goes through the string format.
            Assert.Equal("Probe seven", Format(New ValueOfItemType(New ItemType(Guid.NewGuid(), Labels.LabelResource("Probe7")))).Value)
        End Sub

        <Fact>
        Public Sub ExportFormats_KeepTheStoredUnitUnscaled()
            ' The export factory is used here in place of the standard factory.
            Dim item As New MeasurementItem(New ValueOfDouble(1234.5, 3, StandardUnits.Volt), NewTriple())

            Dim formatted = ExportFormatFactory.StandardFormats(item).FormatToStringRepresentation(item, CultureInfo.InvariantCulture)

            ' Three significant digits still apply: 1234.5 becomes 1230. No prefix is chosen, so
            ' the unit stays V.
            Assert.Equal("1230", formatted.Value)
            Assert.Equal("V", formatted.Unit)
        End Sub

        ' --- Rules of the numeric text ---

        <Theory>
        <InlineData(999.7, 3, "1.00", "kV")>
        <InlineData(0, 3, "0.00", "V")>
        <InlineData(1234.5, Integer.MaxValue, "1.2345", "kV")>
        Public Sub Numeric_AutoScale(data As Double, digits As Integer, value As String, unit As String)
            ' 999.7 rounds to 1000 at three digits before the prefix is picked, giving "1.00" kV.
            ' Zero gets no prefix and shows "0.00". Integer.MaxValue digits means no rounding and
            ' no padding: "1.2345" kV.
            Dim formatted = Format(New ValueOfDouble(data, digits, StandardUnits.Volt))

            Assert.Equal(value, formatted.Value)
            Assert.Equal(unit, formatted.Unit)
        End Sub

        <Fact>
        Public Sub Numeric_SecondsScaleOnlyDownwards_AndDecimalDigitsAndCultureApply()
            Dim triple = NewTriple()
            ' One decimal place is set on a format stored under this test's own triple.
            Dim numeric As New FormatForValueOfNumeric() With {.DecimalDigits = 1}
            StandardFormatFactory.StandardFormats.AddOrSet(triple, numeric)

            ' 0.012345 s shows as 12.3, so the seconds were scaled down to thousandths and cut to
            ' the one decimal the format asks for.
            Assert.Equal("12.3", Format(New ValueOfDouble(0.012345, 5, StandardUnits.Second), triple).Value)
            ' 1234.56 s is not scaled up to a kilo prefix. It keeps one decimal, rounded to
            ' 1234.6, and uses the German comma.
            Dim large = Format(New ValueOfDouble(1234.56, 6, StandardUnits.Second), triple, CultureInfo.GetCultureInfo("de-DE"))
            Assert.Equal("1234,6", large.Value)
            Assert.Equal("s", large.Unit)
        End Sub

        ' --- Lookup order of FormatDictionary ---

        <Fact>
        Public Sub FormatDictionary_TripleBeforeItemTypeBeforeUnitBeforeStandardFormat()
            Dim triple = NewTriple()
            Dim item As New MeasurementItem(New ValueOfDouble(1, 3, StandardUnits.Volt), triple)
            ' A new, empty dictionary is used so the lookup order is checked without entries from
            ' the shared one.
            Dim dictionary As New FormatDictionary()
            Dim byUnit As New FormatForValueOfNumeric()
            Dim byItemType As New FormatForValueOfNumeric()
            Dim byTriple As New FormatForValueOfNumeric()

            ' With no entries, the lookup falls back to a standard format for the result's type,
            ' which is none of the three formats made above.
            Assert.IsType(Of FormatForValueOfNumeric)(dictionary(item))
            ' Each AddOrSet adds a more specific key, and each one overrides the entries before
            ' it: unit, then item type, then triple.
            dictionary.AddOrSet(StandardUnits.Volt, byUnit)
            Assert.Same(byUnit, dictionary(item))
            dictionary.AddOrSet(triple.ItemType, byItemType)
            Assert.Same(byItemType, dictionary(item))
            dictionary.AddOrSet(triple, byTriple)
            Assert.Same(byTriple, dictionary(item))

            ' Only a format of the result's own format type counts.
            dictionary.Remove(triple, GetType(FormatForValueOfNumeric))
            ' A string format under the triple does not match a ValueOfDouble result, so the
            ' lookup skips it and returns the item-type entry.
            dictionary.AddOrSet(triple, New FormatForValueOfString())
            Assert.Same(byItemType, dictionary(item))
        End Sub

    End Class

End Namespace
