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
            ' The text stays in memory, so the round trip involves no files.
            Dim text As New StringWriter()
            Using writer As XmlWriter = XmlWriter.Create(text)
                ' WriteXml writes only the content, and the caller writes the enclosing element,
                ' as with XmlSerializer; ReadXml is expected to consume that element.
                writer.WriteStartElement(wrapperName)
                original.WriteXml(writer)
                writer.WriteEndElement()
            End Using

            Using reader As XmlReader = XmlReader.Create(New StringReader(text.ToString()))
                ' This moves past the XML declaration onto the wrapper's start element, where
                ' ReadXml starts reading.
                reader.MoveToContent()
                target.ReadXml(reader)
                reader.MoveToContent()
                ' EOF after skipping trailing whitespace means ReadXml also consumed the wrapper's
                ' end tag. A reader left inside or on the end tag would fail this.
                Assert.True(reader.EOF)
            End Using
            Return target
        End Function

        <Fact>
        Public Sub ValueOfWaveKeepsWaveAndAlteredWave()
            ' Start time 0.25 and sample interval 0.5, in the order used by the wave helpers of
            ' the ROI tests.
            Dim wave As New WaveData(New Single() {1.0F, 2.0F, 3.0F, 4.0F}, 0.25, 0.5)
            Dim filtered As New BandwidthFilteredWave(wave)
            filtered.SetValues(New Single() {1.5F, 2.5F}, 1.0, 50)
            Dim original As New ValueOfWave(wave, 4, StandardUnits.Volt) With {.AlteredWave = filtered}

            Dim copy = RoundTrip(original, New ValueOfWave(), "Result")

            Assert.Equal(original, copy)
            Assert.Equal(original.Unit, copy.Unit)
            Dim copiedFilter = Assert.IsType(Of BandwidthFilteredWave)(copy.AlteredWave)
            ' The filter's bandwidth, given as the third argument of SetValues, survives the round
            ' trip.
            Assert.Equal(50, copiedFilter.BandWidth)
            ' The read filter points to the copy's own Data instance, so the link between the
            ' altered wave and its source is rebuilt on read.
            Assert.Same(copy.Data, copiedFilter.OriginalWaveData)
        End Sub

        <Fact>
        Public Sub MeasurementItemKeepsTripleHealthAndResult()
            Dim triple As New MeasurementItemIdentifierTriple(StandardItemTypes.Dose, StandardSensorTypes.DeviceInfo, StandardDeviceTypes.Empty)
            Dim original As New MeasurementItem(New ValueOfDouble(3.5, 2, StandardUnits.Gray), triple) With {
                .MeasurementItemHealth = MeasurementHealth.Faulted}

            ' Empty() supplies a blank item for ReadXml to fill in.
            Dim copy = RoundTrip(original, MeasurementItem.Empty(), "MeasurementItem")

            Assert.Equal(original, copy)
            Assert.Equal(MeasurementHealth.Faulted, copy.MeasurementItemHealth)
            ' Comparing the label checks that the item type is resolved to a usable type with its
            ' labels, not just matched by id.
            Assert.Equal(triple.ItemType.LabelResource.Label, copy.IdentifierTriple.ItemType.LabelResource.Label)
            Assert.Equal(StandardUnits.Gray, DirectCast(copy.Result, ValueOfDouble).Unit)

            ' A value type of the host is read back only once it is registered as known type.
            Dim hostItem As New MeasurementItem(New Global.HostApplication.HostValue("host"), triple)
            ' Before registration the unknown value type makes reading fail with a serialization
            ' exception (ThrowsAny accepts subclasses). This assert has to come before
            ' AddKnownType.
            Assert.ThrowsAny(Of Runtime.Serialization.SerializationException)(Function() RoundTrip(hostItem, MeasurementItem.Empty(), "MeasurementItem"))
            Session.KnownTypesLocator.AddKnownType(GetType(Global.HostApplication.HostValue))
            ' After AddKnownType the host value reads back equal to the written one.
            Assert.Equal(hostItem.Result, RoundTrip(hostItem, MeasurementItem.Empty(), "MeasurementItem").Result)
        End Sub

    End Class

End Namespace

Namespace Global.HostApplication

    ''' <summary>
    ''' A value type of a host application, outside the Obdedex namespaces.
    ''' </summary>
    Public Class HostValue
        Inherits ValueOfString

        ''' <summary>
        ''' Parameterless constructor, next to the one taking the string data.
        ''' </summary>
        Public Sub New()
        End Sub

        Public Sub New(ByVal data As String)
            MyBase.New(data)
        End Sub
    End Class

End Namespace
