Imports System.IO
Imports System.Xml
Imports System.Xml.Serialization
Imports Obdedex.MeasurementFramework.Measurement
Imports Obdedex.MeasurementFramework.Types
Imports Obdedex.MeasurementFramework.Units
Imports Obdedex.MeasurementFramework.Values

Namespace Obdedex.MeasurementFramework.Tests

    ''' <summary>
    ''' Values and items written through their own WriteXml and read back through ReadXml.
    ''' </summary>
    Public Class SerializationTests

        ''' <summary>
        ''' Writes <paramref name="original"/> into a wrapper element as a serializer does, reads it
        ''' into <paramref name="target"/> and checks that exactly the wrapper was consumed.
        ''' </summary>
        Private Shared Function RoundTrip(Of T As IXmlSerializable)(original As T, target As T, wrapperName As String) As T
            Dim text As New StringWriter()
            Using writer As XmlWriter = XmlWriter.Create(text)
                writer.WriteStartElement(wrapperName)
                original.WriteXml(writer)
                writer.WriteEndElement()
            End Using

            Using reader As XmlReader = XmlReader.Create(New StringReader(text.ToString()))
                reader.MoveToContent()
                target.ReadXml(reader)
                reader.MoveToContent()
                Assert.True(reader.EOF)
            End Using
            Return target
        End Function

        <Fact>
        Public Sub ValueOfDoubleKeepsDataDigitsAndUnit()
            Dim original As New ValueOfDouble(0.0125, 3, StandardUnits.Kilogram)

            Dim copy = RoundTrip(original, New ValueOfDouble(), "Result")

            Assert.Equal(original, copy)
            Assert.Equal(0.0125, copy.Data)
            Assert.Equal(3, copy.SignificantDigits)
            Assert.Equal(original.Unit, copy.Unit)
            Assert.IsType(Of SIMetricPrefix)(copy.Unit.Prefix)
        End Sub

        <Fact>
        Public Sub ValueOfWaveKeepsWaveAndAlteredWave()
            Dim wave As New WaveData(New Single() {1.0F, 2.0F, 3.0F, 4.0F}, 0.25, 0.5)
            Dim filtered As New BandwidthFilteredWave(wave)
            filtered.SetValues(New Single() {1.5F, 2.5F}, 1.0, 50)
            Dim original As New ValueOfWave(wave, 4, StandardUnits.Volt) With {.AlteredWave = filtered}

            Dim copy = RoundTrip(original, New ValueOfWave(), "Result")

            Assert.Equal(original, copy)
            Assert.Equal(original.Unit, copy.Unit)
            Dim copiedFilter = Assert.IsType(Of BandwidthFilteredWave)(copy.AlteredWave)
            Assert.Equal(50, copiedFilter.BandWidth)
            Assert.Same(copy.Data, copiedFilter.OriginalWaveData)
        End Sub

        <Fact>
        Public Sub StringBooleanTimeIntervalAndPulseValuesKeepTheirData()
            Dim pulses As New List(Of Pulse) From {New Pulse(2, 8, 0.001), New Pulse(12, 20, 0.001)}
            Dim originals As New List(Of Tuple(Of ValueBase, ValueBase)) From {
                Tuple.Create(Of ValueBase, ValueBase)(New ValueOfString("Zürich <&> ""quoted"""), New ValueOfString()),
                Tuple.Create(Of ValueBase, ValueBase)(New ValueOfBoolean(True), New ValueOfBoolean()),
                Tuple.Create(Of ValueBase, ValueBase)(New ValueOfTimeInterval(New TimeIntervalData(1.5, 4.0), 3, StandardUnits.Second), New ValueOfTimeInterval()),
                Tuple.Create(Of ValueBase, ValueBase)(New ValueOfPulse(New PulseData(0.5F, pulses), StandardUnits.Volt), New ValueOfPulse())}

            For Each pair In originals
                Dim copy = RoundTrip(pair.Item1, pair.Item2, "Result")

                Assert.Equal(pair.Item1, copy)
                Assert.Equal(pair.Item1.Data.GetType(), copy.Data.GetType())
            Next
        End Sub

        <Fact>
        Public Sub MeasurementItemKeepsTripleHealthAndResult()
            Dim triple As New MeasurementItemIdentifierTriple(StandardItemTypes.Dose, StandardSensorTypes.DeviceInfo, StandardDeviceTypes.Empty)
            Dim original As New MeasurementItem(New ValueOfDouble(3.5, 2, StandardUnits.Gray), triple) With {
                .MeasurementItemHealth = MeasurementHealth.Faulted}

            Dim copy = RoundTrip(original, MeasurementItem.Empty(), "MeasurementItem")

            Assert.Equal(original, copy)
            Assert.Equal(MeasurementHealth.Faulted, copy.MeasurementItemHealth)
            Assert.Equal(triple.ItemType.LabelResource.Label, copy.IdentifierTriple.ItemType.LabelResource.Label)
            Assert.Equal(StandardUnits.Gray, DirectCast(copy.Result, ValueOfDouble).Unit)
        End Sub

    End Class

End Namespace
