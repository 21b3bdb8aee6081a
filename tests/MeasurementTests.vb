Imports System.Collections.ObjectModel
Imports System.Threading
Imports Obdedex.MeasurementFramework
Imports Obdedex.MeasurementFramework.Device
Imports Obdedex.MeasurementFramework.Measurement
Imports Obdedex.MeasurementFramework.Profiles
Imports Obdedex.MeasurementFramework.Types
Imports Obdedex.MeasurementFramework.Units
Imports Obdedex.MeasurementFramework.Values

Namespace Obdedex.MeasurementFramework.Tests

    Public Class MeasurementTests

        ''' <summary>
        ''' Shared by the fixed sensor types below, which other test classes in the assembly can
        ''' reach because they are Friend.
        ''' </summary>
        Private Shared ReadOnly Labels As New LabelResourceManager(GetType(LabelResourceManager))
        Friend Shared ReadOnly SensorA As New SensorType(New Guid("0A0A0A0A-0000-4000-8000-000000000001"), Labels.LabelResource("TestSensorA"))
        Friend Shared ReadOnly SensorB As New SensorType(New Guid("0B0B0B0B-0000-4000-8000-000000000002"), Labels.LabelResource("TestSensorB"))

        Friend Shared Function Triple(itemType As ItemType, sensor As SensorType) As MeasurementItemIdentifierTriple
            Return New MeasurementItemIdentifierTriple(itemType, sensor, StandardDeviceTypes.Empty)
        End Function

        ''' <summary>
        ''' Every helper value uses seconds and three significant digits; only the number differs.
        ''' </summary>
        Private Shared Function Dbl(value As Double) As ValueOfDouble
            Return New ValueOfDouble(value, 3, StandardUnits.Second)
        End Function

        ''' <summary>
        ''' A measurement with Dose/A = 1, Duration/A = 2 and Dose/B = 3.
        ''' </summary>
        Private Shared Function CreateMeasurement() As SingleMeasurement
            ' A new SingleMeasurement already holds the MeasurementId item, so this measurement
            ' ends with four items.
            Dim measurement As New SingleMeasurement()
            Dim manipulator As New MeasurementManipulator(measurement)
            manipulator.SetOrAddMeasurementItem(StandardItemTypes.Dose, SensorA, StandardDeviceTypes.Empty, Dbl(1))
            manipulator.SetOrAddMeasurementItem(StandardItemTypes.Duration, SensorA, StandardDeviceTypes.Empty, Dbl(2))
            manipulator.SetOrAddMeasurementItem(StandardItemTypes.Dose, SensorB, StandardDeviceTypes.Empty, Dbl(3))
            Return measurement
        End Function

        <Fact>
        Public Sub Manipulator_AddsReplacesAndRemovesItems_AndRaisesStateChangedOnAPoolThread()
            Dim measurement As New SingleMeasurement()
            Dim manipulator As New MeasurementManipulator(measurement)
            Dim items = measurement.MeasurementItemCollection
            Assert.Equal(1, items.Count) ' the MeasurementId item

            manipulator.SetOrAddMeasurementItem(StandardItemTypes.Dose, SensorA, StandardDeviceTypes.Empty, Dbl(1))
            ' The second call with the same triple replaces the value instead of adding an item.
            ' The count stays 2, and the item keeps index 1, right after the MeasurementId item.
            manipulator.SetOrAddMeasurementItem(StandardItemTypes.Dose, SensorA, StandardDeviceTypes.Empty, Dbl(5))
            Assert.Equal(2, items.Count)
            Assert.Equal(5.0, CType(items(Triple(StandardItemTypes.Dose, SensorA)).Result, ValueOfDouble).Data)
            Assert.Equal(1, items.IndexOf(items(Triple(StandardItemTypes.Dose, SensorA))))

            ' An existing item of the same value type is returned as it is; a new one gets a fresh value.
            Dim existing = manipulator.GetOrCreateItemWithValueType(Triple(StandardItemTypes.Dose, SensorA), GetType(ValueOfDouble))
            Assert.Equal(5.0, CType(existing.Result, ValueOfDouble).Data)
            ' No Modality item exists yet, so a new item with a ValueOfString result is created
            ' and put into the collection.
            Dim created = manipulator.GetOrCreateItemWithValueType(Triple(StandardItemTypes.Modality, SensorA), GetType(ValueOfString))
            Assert.IsType(Of ValueOfString)(created.Result)
            Assert.Same(created, items(Triple(StandardItemTypes.Modality, SensorA)))

            manipulator.RemoveItem(StandardItemTypes.Modality, SensorA, StandardDeviceTypes.Empty)
            Assert.False(items.Contains(Triple(StandardItemTypes.Modality, SensorA)))

            ' The event arrives on a pool thread, so the test waits on this event for up to five
            ' seconds before reading what the handler stored.
            Dim raised As New ManualResetEvent(False)
            Dim newState As MeasurementState
            Dim handlerThread As Thread = Nothing
            AddHandler measurement.MeasurementStateChanged,
                Sub(sender, e)
                    newState = e.NewState
                    handlerThread = Thread.CurrentThread
                    raised.Set()
                End Sub
            manipulator.SetState(MeasurementState.Finished)

            Assert.True(raised.WaitOne(5000))
            Assert.Equal(MeasurementState.Finished, newState)
            Assert.Equal(MeasurementState.Finished, measurement.MeasurementState)
            Assert.True(handlerThread.IsThreadPoolThread)
        End Sub

        <Fact>
        Public Sub Collection_FindsItemsByCategoryItemTypeAndSensorType()
            Dim measurement = CreateMeasurement()
            Dim manipulator As New MeasurementManipulator(measurement)
            ' A flag item is added so that the Flag category holds two items.
            manipulator.SetOrAddMeasurementItem(StandardItemTypes.VirtualMeasurementFlag, SensorB, StandardDeviceTypes.Empty, New ValueOfBoolean(True))
            Dim items = measurement.MeasurementItemCollection

            Assert.Equal(2, items(StandardItemTypes.Dose).Count)
            ' SensorA has the Dose and Duration items.
            Assert.Equal(2, items(SensorA).Count)
            Assert.Single(items(StandardItemTypes.Dose, SensorB))
            ' The MeasurementId item and the virtual-measurement flag are both in the Flag category.
            Assert.Equal(2, items(CType(StandardItemTypeCategories.Flag, AbstractType)).Count)
            Assert.True(items.OnlyContainsItemOfCategory(StandardItemTypes.VirtualMeasurementFlag))
            Assert.False(items.OnlyContainsItemOfCategory(StandardItemTypes.Modality))
            Assert.Contains(SensorB, items.SensorTypes)
            ' Index 1 is the first item added after the MeasurementId item.
            Assert.Equal(StandardItemTypes.Dose, items(1).IdentifierTriple.ItemType)

            ' A lookup by AbstractType also returns the items of that exact item type.
            Assert.Equal(2, items(CType(StandardItemTypes.Dose, AbstractType)).Count)
        End Sub

        <Fact>
        Public Sub Filters_OneOffCopiesAndLiveFollowsRemoval()
            Dim measurement = CreateMeasurement()
            Dim manipulator As New MeasurementManipulator(measurement)
            Dim source = measurement.MeasurementItemCollection

            ' A one-off filter copies the items that match now. Only Dose/B has SensorB.
            Dim bySensor = MeasurementItemCollectionFilter.FilterInclude(source, New Collection(Of AbstractType) From {SensorB})
            Assert.Single(bySensor)
            ' Three of the four items hold ValueOfDouble; the MeasurementId item does not.
            Dim byValueType = MeasurementItemCollectionFilter.FilterInclude(source, New Collection(Of Type) From {GetType(ValueOfDouble)})
            Assert.Equal(3, byValueType.Count)

            ' The live filter watches the source until it is disposed at the end of the Using
            ' block.
            Using live As New ObservedMeasurementItemCollectionFilterIncludeAbstractType(source)
                Dim filtered = live.FilterInclude(New ObservableCollection(Of AbstractType) From {StandardItemTypes.Dose})
                Assert.Equal(2, filtered.Count)
                Dim removed = source(Triple(StandardItemTypes.Dose, SensorA))

                ' Removing Dose/A from the source also removes it from the live filtered
                ' collection.
                manipulator.RemoveItem(StandardItemTypes.Dose, SensorA, StandardDeviceTypes.Empty)

                Assert.Single(filtered)
                Assert.Equal(SensorB, filtered(0).IdentifierTriple.SensorType)
                ' Only the item still held reports its result changes, and once.
                Dim reported As New List(Of Object)
                AddHandler filtered.AnyPropertyInAnyMeasurementItemResultChanged, Sub(sender, e) reported.Add(sender)
                ' The removed item's result change should not be reported, and the held item's
                ' change should be reported exactly once.
                CType(removed.Result, ValueOfDouble).SetData(8.0)
                CType(filtered(0).Result, ValueOfDouble).SetData(9.0)
                Assert.Same(filtered(0).Result, Assert.Single(reported))
                ' The one-off result keeps its copy.
                Assert.Single(bySensor)
            End Using
        End Sub

        <Fact>
        Public Sub ItemProfileMapper_LaysOutItemsInProfileOrderWithFillers()
            Dim measurement = CreateMeasurement()
            ' The profile asks for Duration/A, StartTime/A (absent from the measurement) and
            ' Dose/B; Dose/A is left out.
            Dim data As New ViewingProfileData("Layout")
            data.Items.AddRange({Triple(StandardItemTypes.Duration, SensorA),
                                 Triple(StandardItemTypes.StartTime, SensorA),
                                 Triple(StandardItemTypes.Dose, SensorB)})
            Dim profile As New ViewingProfile(data)

            Using mapper As New ItemProfileMapper(measurement.MeasurementItemCollection, profile)
                Dim items = mapper.Items
                Assert.Equal(3, items.Count)
                Assert.Same(measurement.MeasurementItemCollection(Triple(StandardItemTypes.Duration, SensorA)), items(0))
                Assert.Equal(Triple(StandardItemTypes.StartTime, SensorA), items(1).IdentifierTriple)
                ' The absent StartTime/A gets a filler item with a ValueEmpty result at its
                ' profile position.
                Assert.IsType(Of ValueEmpty)(items(1).Result)
                Assert.Same(measurement.MeasurementItemCollection(Triple(StandardItemTypes.Dose, SensorB)), items(2))

                ' The filler is replaced once the source has the item.
                Dim manipulator As New MeasurementManipulator(measurement)
                manipulator.SetOrAddMeasurementItem(StandardItemTypes.StartTime, SensorA, StandardDeviceTypes.Empty, Dbl(7))
                ' The mapper's slot now holds the added item, whose value is 7.
                Assert.Equal(7.0, CType(mapper.Items(1).Result, ValueOfDouble).Data)
            End Using
        End Sub

        <Fact>
        Public Sub DisplayProfilePair_ProfileItemsStillReportResultChanges()
            Dim measurement = CreateMeasurement()
            Dim data As New ViewingProfileData("Pair")
            data.Items.Add(Triple(StandardItemTypes.Dose, SensorA))
            Dim pair As New MeasurementDisplayProfilePair() With {.Profile = New ViewingProfile(data), .Measurement = measurement}
            Dim reported As Integer = 0
            ' Counts raises of the event, since setting one value may raise it more than once; the
            ' assertion only needs at least one.
            AddHandler pair.ProfileMeasurementItems.AnyPropertyInAnyMeasurementItemResultChanged, Sub(sender, e) reported += 1

            CType(pair.ProfileMeasurementItems(0).Result, ValueOfDouble).SetData(9.0)

            Assert.NotEqual(0, reported)
        End Sub

        <Fact>
        Public Sub CharacteristicEvaluator_ClassifiesMammoFluoroAndRad()
            ' Constructed with the Modality, Duration and Generic item types and the text "Mammo".
            Dim evaluator As New MeasurementCharacteristicEvaluator(StandardItemTypes.Modality, StandardItemTypes.Duration, StandardItemTypes.Generic, "Mammo")

            Dim mammo = CreateMeasurement()
            Dim mammoManipulator As New MeasurementManipulator(mammo)
            mammoManipulator.SetOrAddMeasurementItem(StandardItemTypes.Modality, SensorA, StandardDeviceTypes.Empty, New ValueOfString("Mammo"))
            Dim fluoro As New SingleMeasurement()
            Dim fluoroManipulator As New MeasurementManipulator(fluoro)
            ' This measurement has only a Duration of 2.5 and is classified as Fluoro, while
            ' CreateMeasurement's Duration of 2 is classified as Rad.
            fluoroManipulator.SetOrAddMeasurementItem(StandardItemTypes.Duration, SensorB, StandardDeviceTypes.Empty, Dbl(2.5))
            Dim rad = CreateMeasurement() ' duration exactly 2 is not fluoro

            Assert.Equal(MeasurementCharacteristic.Mammo, evaluator.GetCharacteristic(mammo))
            Assert.Equal(MeasurementCharacteristic.Fluoro, evaluator.GetCharacteristic(fluoro))
            Assert.Equal(MeasurementCharacteristic.Rad, evaluator.GetCharacteristic(rad))
            ' For several measurements, Fluoro wins over Rad, and Mammo wins over both Fluoro and
            ' Rad.
            Assert.Equal(MeasurementCharacteristic.Fluoro, evaluator.GetCharacteristic({rad, fluoro}))
            Assert.Equal(MeasurementCharacteristic.Mammo, evaluator.GetCharacteristic({fluoro, mammo, rad}))

            Dim sensors = MeasurementCharacteristicEvaluator.GetSensors({fluoro, rad})
            ' Sensors appear in first-seen order without repeats. SensorB is listed once, although
            ' both measurements hold it.
            Assert.Equal({StandardSensorTypes.EmptySensor, SensorB, SensorA}, sensors.ToArray())
        End Sub

        <Fact>
        Public Sub Collection_RejectsDuplicateTriple()
            Dim items = CreateMeasurement().MeasurementItemCollection
            Dim duplicate As New MeasurementItem(Dbl(4), Triple(StandardItemTypes.Dose, SensorA))

            ' The insert fails, and the count stays at four: the MeasurementId item and three
            ' others.
            Assert.Throws(Of DuplicateItemException)(Sub() items.Insert(0, duplicate))
            Assert.Equal(4, items.Count)
        End Sub

        <Fact>
        Public Sub Device_ErrorText_FirstErrorWinsUntilReset()
            Using device As New TestDevice()
                ' The second error does not overwrite the first; only Reset clears the text.
                device.RaiseError("first")
                device.RaiseError("second")
                Assert.Equal("first", device.ErrorText)

                device.Reset()
                Dim labelled As New InvalidOperationException("long message")
                ' A "ShortLabel" entry in the exception's Data is used as the error text in place
                ' of the message.
                labelled.Data("ShortLabel") = "short"
                device.RaiseError(labelled, "fallback")
                Assert.Equal("short", device.ErrorText)

                device.Reset()
                ' Without that entry the default text is used, not the exception message.
                device.RaiseError(New InvalidOperationException("long message"), "fallback")
                Assert.Equal("fallback", device.ErrorText)
            End Using
        End Sub

        <Fact>
        Public Sub DeviceInformation_EmptyReadsBackThroughItsBaseType()
            ' The base type is declared with the Empty type as a known type, so the serializer can
            ' write and read that concrete type through its base type.
            Dim serializer As New Runtime.Serialization.DataContractSerializer(GetType(DeviceConcreteInformation), {GetType(DeviceConcreteInformationEmpty)})
            Using stream As New IO.MemoryStream()
                serializer.WriteObject(stream, DeviceConcreteInformation.Empty())
                ' The stream is rewound so that ReadObject starts at the written data.
                stream.Position = 0
                Assert.Equal(DeviceConcreteInformation.Empty(), serializer.ReadObject(stream))
            End Using
        End Sub

        ''' <summary>
        ''' A device driving the protected error hooks of <see cref="MeasurementDevice"/>.
        ''' </summary>
        Private Class TestDevice
            Inherits EmptyMeasurementDevice

            ''' <summary>
            ''' These methods make the protected error hooks of the base device callable from the
            ''' test.
            ''' </summary>
            Public Sub RaiseError(text As String)
                SetErrorText(text)
            End Sub

            Public Sub RaiseError(ex As Exception, defaultText As String)
                SetErrorText(ex, defaultText)
            End Sub

            Public Sub Reset()
                ResetErrorText()
            End Sub
        End Class
    End Class
End Namespace
