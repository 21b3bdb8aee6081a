Imports System.IO
Imports System.Runtime.Serialization
Imports Obdedex.MeasurementFramework
Imports Obdedex.MeasurementFramework.Types
Imports Obdedex.MeasurementFramework.Units

' The library's shared caches (LabelResourceManager's among them) are filled on the host's UI
' thread and are not made for concurrent first use, so the test classes run one after another.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Namespace Obdedex.MeasurementFramework.Tests

    ''' <summary>
    ''' Identities (item, sensor, device types and their triple), the label managers and the
    ''' embedded text resources.
    ''' </summary>
    Public Class TypesTests

        ''' <summary>
        ''' Each call builds a new manager from LabelResourceManager's own type, so a lookup by name
        ''' finds the same resource texts that the standard types carry.
        ''' </summary>
        Private Shared Function Labels() As LabelResourceManager
            Return New LabelResourceManager(GetType(LabelResourceManager))
        End Function

        ''' <summary>
        ''' This is the shared fixture triple: the standard dose item, the device-info sensor and
        ''' the standard empty device type.
        ''' </summary>
        Private Shared Function DoseTriple() As MeasurementItemIdentifierTriple
            Return New MeasurementItemIdentifierTriple(StandardItemTypes.Dose, StandardSensorTypes.DeviceInfo, StandardDeviceTypes.Empty)
        End Function

        ' --- Jobs ---

        <Fact>
        Public Sub Triple_IsADictionaryKeyForTriplesWithEqualParts()
            ' The key is the standard triple instance, so the lookup below only succeeds if triple
            ' equality and hashing go by the parts' values rather than by reference.
            Dim byTriple As New Dictionary(Of MeasurementItemIdentifierTriple, String) From {{DoseTriple(), "dose"}}
            ' Every part here is a new object built from a standard Id and a label looked up by
            ' name, so none of them is the standard instance.
            Dim sameIds As New MeasurementItemIdentifierTriple(
                New ItemType(StandardItemTypes.Dose.Id, Labels().LabelResource("Dose")),
                New SensorType(StandardSensorTypes.DeviceInfo.Id, Labels().LabelResource("DeviceInfo")),
                New DeviceType(StandardDeviceTypes.Empty.Id, Labels().LabelResource("DeviceTypeEmpty")))
            ' Only the device type differs here: DeviceType.Empty() is used instead of
            ' StandardDeviceTypes.Empty, and the test expects that to make a different key.
            Dim otherDevice As New MeasurementItemIdentifierTriple(StandardItemTypes.Dose, StandardSensorTypes.DeviceInfo, DeviceType.Empty())

            Assert.Equal("dose", byTriple(sameIds))
            Assert.False(byTriple.ContainsKey(otherDevice))
        End Sub

        <Fact>
        Public Sub LabelResourceManager_ReturnsResourceTextAndFallsBackForUnknownId()
            ' The first two texts come from the embedded resources. An Id with no resource falls
            ' back to the identifier in upper case, so "NoSuchLabel" gives "NOSUCHLABEL".
            Assert.Equal("Start time", StandardItemTypes.StartTime.LabelResource.Label)
            Assert.Equal("Flags", StandardItemTypeCategories.Flag.LabelResource.Label)
            Assert.Equal("NOSUCHLABEL", Labels().Label("NoSuchLabel"))
        End Sub

        <Fact>
        Public Sub LabelResourceManager_WithoutShortLongMatrixOrDescriptionResources_FallsBack()
            ' The start-time label has only a plain text resource, so each variant shows its own
            ' fallback.
            Dim label As LabelResource = StandardItemTypes.StartTime.LabelResource

            ' Short and long texts fall back to the plain label.
            Assert.Equal("Start time", label.LabelShort)
            Assert.Equal("Start time", label.LabelLong)
            ' Matrix text and description fall back to an empty string, not to the label.
            Assert.Equal(String.Empty, label.LabelMatrix)
            Assert.Equal(String.Empty, label.Description)
        End Sub

        <Fact>
        Public Sub FixedLabelResourceManager_ReturnsWhatWasSet()
            Dim manager As New FixedLabelResourceManager()
            ' The asserts map the second, third and fifth arguments to Label, LabelLong and
            ' Description, and LabelShort reads "Peak".
            manager.AddOrSetLabel("Peak", "Peak value", "Peak value of the wave", "Peak", "Highest sample")

            Dim label As LabelResource = manager.LabelResource("Peak")

            Assert.Equal("Peak value", label.Label)
            Assert.Equal("Peak value of the wave", label.LabelLong)
            Assert.Equal("Peak", label.LabelShort)
            Assert.Equal("Highest sample", label.Description)
        End Sub

        <Fact>
        Public Sub FixedLabelResourceManager_FallsBackToLabelThenToUpperCasedIdentifier()
            Dim manager As New FixedLabelResourceManager()
            ' Only the Id and the plain label are given, so every other variant must come from a
            ' fallback.
            manager.AddOrSetLabel("Mean", "Mean value")

            ' Unlike the resource-backed manager, this manager's matrix text falls back to the
            ' label instead of to an empty string.
            Assert.Equal("Mean value", manager.LabelShort("Mean"))
            Assert.Equal("Mean value", manager.LabelMatrix("Mean"))
            ' The warning for a missing label reads its text from the Strings resources.
            Assert.Equal("UNKNOWN", manager.Label("Unknown"))
        End Sub

        <Fact>
        Public Sub Triple_SurvivesADataContractRoundTripWithLabelsLookedUpAgain()
            ' The item type is a flag-category item, so the round trip must also restore the
            ' category.
            Dim original As New MeasurementItemIdentifierTriple(StandardItemTypes.VirtualMeasurementFlag, StandardSensorTypes.EmptySensor, StandardDeviceTypes.Empty)
            Dim serializer As New DataContractSerializer(GetType(MeasurementItemIdentifierTriple))
            Dim copy As MeasurementItemIdentifierTriple

            Using stream As New MemoryStream()
                serializer.WriteObject(stream, original)
                ' The stream is rewound after writing, or ReadObject would start at the end and
                ' find nothing to read.
                stream.Position = 0
                copy = DirectCast(serializer.ReadObject(stream), MeasurementItemIdentifierTriple)
            End Using

            ' The copy must equal the original and also answer with its category and label texts,
            ' which the test name says are looked up again after reading.
            Assert.Equal(original, copy)
            Assert.Equal(StandardItemTypeCategories.Flag, copy.ItemType.Category)
            Assert.Equal("Virtual measurement", copy.ItemType.LabelResource.Label)
            Assert.Equal("No sensor", copy.SensorType.LabelResource.Label)
        End Sub

        <Fact>
        Public Sub ItemTypesDictionary_BecomesReadOnlyMapOfItemTypes()
            Dim items As New List(Of ItemType) From {StandardItemTypes.Dose}
            ' The source maps each sensor type to a mutable list of item types. Create turns it
            ' into a read-only map with the same entries.
            Dim source As New ItemTypesDictionary From {{StandardSensorTypes.DeviceInfo, items}}

            Dim map As ReadOnlyItemTypesDictionary = ReadOnlyItemTypesDictionary.Create(source)

            Assert.Equal({StandardItemTypes.Dose}, map(StandardSensorTypes.DeviceInfo))
            ' A set is a collection but no list.
            Dim fromSet = ReadOnlyItemTypesDictionary.Create(New Dictionary(Of SensorType, ICollection(Of ItemType)) From {{StandardSensorTypes.DeviceInfo, New HashSet(Of ItemType) From {StandardItemTypes.Dose}}})
            ' The set's single item still comes back as the same one-element sequence.
            Assert.Equal({StandardItemTypes.Dose}, fromSet(StandardSensorTypes.DeviceInfo))
        End Sub

        <Fact>
        Public Sub PrefixTexts_ComeFromTheEmbeddedResources()
            ' Both symbols and full names are read from the embedded resources, for metric and
            ' time prefixes alike.
            Assert.Equal("k", New SIMetricPrefix(MetricPrefix.Kilo).PrefixSymbol)
            Assert.Equal("Kilo", New SIMetricPrefix(MetricPrefix.Kilo).PrefixName)
            Assert.Equal("min", New SITimePrefix(TimePrefix.Minute).PrefixSymbol)
            Assert.Equal("Minute", New SITimePrefix(TimePrefix.Minute).PrefixName)
            ' The empty prefix has no symbol but is still named "None".
            Assert.Equal(String.Empty, Prefix.Empty().PrefixSymbol)
            Assert.Equal("None", Prefix.Empty().PrefixName)
        End Sub

        ' --- Rules the jobs rest on ---

        <Fact>
        Public Sub AbstractType_EqualsByIdAcrossSubclasses()
            Dim dose As ItemType = StandardItemTypes.Dose
            ' This category is a different subclass from ItemType but shares the dose Id.
            Dim categoryWithDoseId As New ItemTypeCategory(dose.Id, Labels().LabelResource("Other"))
            Dim sameLabelOtherId As New ItemType(Guid.NewGuid(), dose.LabelResource)

            ' Equality holds in both directions, and the hash codes match, so the category and the
            ' item type collide as dictionary keys.
            Assert.True(categoryWithDoseId.Equals(dose))
            Assert.True(dose.Equals(categoryWithDoseId))
            Assert.Equal(dose.GetHashCode(), categoryWithDoseId.GetHashCode())
            ' An equal label does not make two types equal; only the Id counts, and Nothing never
            ' equals a type.
            Assert.False(dose.Equals(sameLabelOtherId))
            Assert.False(dose.Equals(Nothing))
        End Sub

    End Class
End Namespace
