Imports System.ComponentModel
Imports System.IO
Imports Obdedex.MeasurementFramework.Measurement
Imports Obdedex.MeasurementFramework.Profiles
Imports Obdedex.MeasurementFramework.Types
Imports Obdedex.MeasurementFramework.Units
Imports Obdedex.MeasurementFramework.Values

Namespace Obdedex.MeasurementFramework.Tests

    Public Class ProfileTests

        ''' <summary>
        ''' Reuses the sensor instances of MeasurementTests, so triples built here compare against
        ''' the same sensors as the triples built there.
        ''' </summary>
        Private Shared ReadOnly SensorA As SensorType = MeasurementTests.SensorA
        Private Shared ReadOnly SensorB As SensorType = MeasurementTests.SensorB

        Private Shared Function Triple(itemType As ItemType, sensor As SensorType) As MeasurementItemIdentifierTriple
            Return MeasurementTests.Triple(itemType, sensor)
        End Function

        ''' <summary>
        ''' Builds the profile data with the given name, grid size and items in the order given. The
        ''' items are not padded to the grid: RadAB is built with 4 items on a 2 x 3 grid, and the
        ''' adjuster test checks that it still holds 4.
        ''' </summary>
        Private Shared Function CreateProfile(name As String, rows As Integer, columns As Integer, ParamArray items As MeasurementItemIdentifierTriple()) As ViewingProfile
            Dim data As New ViewingProfileData(name) With {.RowCount = rows, .ColumnCount = columns}
            data.Items.AddRange(items)
            Return New ViewingProfile(data)
        End Function

        <Fact>
        Public Sub CustomProfile_PadsToTheGridAndSwapsOnChange()
            ' The counts asserted here fit a grid with 2 rows: 2 x 2 gives 4 items at the start,
            ' and 2 x 3 gives 6 items once Columns is set to 3.
            Dim profile As New CustomProfile("Edited")
            Assert.Equal(4, profile.Items.Count)

            profile.Columns = 3
            Assert.Equal(6, profile.Items.Count)

            ' Item 0 is set to Dose/A and item 5 to Duration/A first, so the later change of item
            ' 5 to Dose/A meets a triple that item 0 already holds.
            profile.ChangeItemType(profile.Items(0), StandardItemTypes.Dose, SensorA)
            profile.ChangeItemType(profile.Items(5), StandardItemTypes.Duration, SensorA)
            ' Dose/A is already at 0, so the two swap places.
            profile.ChangeItemType(profile.Items(5), StandardItemTypes.Dose, SensorA)

            Assert.Equal(Triple(StandardItemTypes.Duration, SensorA), profile.Items(0))
            Assert.Equal(Triple(StandardItemTypes.Dose, SensorA), profile.Items(5))
            ' Six distinct items after the swap show that the change moved the existing Dose/A
            ' instead of duplicating it.
            Assert.Equal(6, profile.Items.Distinct().Count())
        End Sub

        <Fact>
        Public Sub CustomProfile_XmlFileRoundTrip_ComesBackEqualAndObservable()
            Dim profile As New CustomProfile("Saved")
            ' With one row, the loaded profile is expected to report 2 columns, which matches the
            ' two items passed to ResetItems.
            profile.Rows = 1
            profile.ResetItems({Triple(StandardItemTypes.Dose, SensorA), Triple(StandardItemTypes.Duration, SensorB)})
            ' GetTempFileName already creates an empty file. The Finally block deletes it even
            ' when an assertion fails.
            Dim file = Path.GetTempFileName()
            Try
                profile.ToXmlFile(file)
                ' FromXmlFile is declared to return ViewingProfile, so the next assertion checks
                ' that the concrete CustomProfile type is restored from the file.
                Dim loaded = ViewingProfile.FromXmlFile(file)

                Assert.IsType(Of CustomProfile)(loaded)
                Assert.Equal(profile, loaded)
                Assert.Equal("Saved", loaded.Name)
                Assert.Equal(1, loaded.Rows)
                Assert.Equal(2, loaded.Columns)
                Assert.Equal(profile.Items, loaded.Items)

                Dim changedProperties As New List(Of String)
                ' This records every property name raised by the loaded instance. The check on
                ' Items then shows that the loaded profile raises change notification itself, and
                ' is not just an inert copy of the data.
                AddHandler loaded.PropertyChanged, Sub(sender, e) changedProperties.Add(e.PropertyName)
                DirectCast(loaded, CustomProfile).ResetItems({Triple(StandardItemTypes.StartTime, SensorA)})
                Assert.Contains(ViewingProfile.PropertyChangedIdentifierItems, changedProperties)
            Finally
                System.IO.File.Delete(file)
            End Try
        End Sub

        <Fact>
        Public Sub Adjuster_OrdersProfileForSensors_DroppingExcludedAndPreferringTypes()
            ' The adjuster gets its profiles from TestProfileMapper: Rad with sensors A and B maps
            ' to RadAB, and the Mammo fallback holds only Modality/A.
            Dim adjuster As New AutomaticProfileAdjuster(New TestProfileMapper())
            ' Duration/A from RadAB has to disappear from the adjusted profile.
            adjuster.DoNotIncludeTypes.Add(StandardItemTypes.Duration)
            ' Dose is preferred to be shown as StartTime. The replacement is skipped where
            ' StartTime for that sensor is already in the profile.
            adjuster.PreferredItemTypes.Add(StandardItemTypes.Dose, StandardItemTypes.StartTime)

            ' Sensor order does not matter and the don't-care sensor is ignored.
            adjuster.AdjustProfileToSensors({SensorB, StandardSensorTypes.EmptySensor, SensorA}, MeasurementCharacteristic.Rad)

            ' Dose/B becomes StartTime/B; Dose/A stays, because StartTime/A is already listed.
            Assert.Equal({Triple(StandardItemTypes.StartTime, SensorB),
                          Triple(StandardItemTypes.Dose, SensorA),
                          Triple(StandardItemTypes.StartTime, SensorA)}, adjuster.Profile.Items.ToArray())
            ' The 2 x 3 grid of RadAB carries over even though only 3 items remain.
            Assert.Equal(2, adjuster.Profile.Rows)
            Assert.Equal(3, adjuster.Profile.Columns)
            ' RadAB still holds its 4 items, so the adjuster works on its own profile and leaves
            ' the mapper's shared instance unchanged.
            Assert.Equal(4, TestProfileMapper.RadAB.Items.Count)

            ' Mammo with sensor A alone has no entry in the map, so FallbackProfileMammo is used
            ' and gives Modality/A.
            adjuster.AdjustProfileToSensors({SensorA}, MeasurementCharacteristic.Mammo)
            Assert.Equal({Triple(StandardItemTypes.Modality, SensorA)}, adjuster.Profile.Items.ToArray())
        End Sub

        <Fact>
        Public Sub Adjuster_AdjustsToAMeasurementsSensors()
            Dim adjuster As New AutomaticProfileAdjuster(New TestProfileMapper())
            Dim measurement As New SingleMeasurement()
            Dim manipulator As New MeasurementManipulator(measurement)
            ' Dose on sensors A and B gives the sensor set {A, B}. The result equals RadAB, so the
            ' lookup resolved to the Rad entry of the map.
            manipulator.SetOrAddMeasurementItem(StandardItemTypes.Dose, SensorA, StandardDeviceTypes.Empty, New ValueOfDouble(1, 3, StandardUnits.Second))
            manipulator.SetOrAddMeasurementItem(StandardItemTypes.Dose, SensorB, StandardDeviceTypes.Empty, New ValueOfDouble(2, 3, StandardUnits.Second))

            adjuster.AdjustProfileToMeasurement(measurement)

            ' Nothing is excluded or preferred on this adjuster, so all 4 RadAB items come
            ' through, Duration/A included.
            Assert.Equal(TestProfileMapper.RadAB.Items, adjuster.Profile.Items)
        End Sub

        ''' <summary>
        ''' Maps Rad with sensors A and B to a 2 x 3 profile, everything else to a fallback.
        ''' </summary>
        Private Class TestProfileMapper
            Inherits MeasurementPropertiesToProfileMapper

            ''' <summary>
            ''' Public so the tests can compare the adjuster's output with the mapped profile.
            ''' </summary>
            Public Shared ReadOnly RadAB As ViewingProfile = CreateProfile("RadAB", 2, 3,
                                                                           Triple(StandardItemTypes.Dose, SensorB),
                                                                           Triple(StandardItemTypes.Duration, SensorA),
                                                                           Triple(StandardItemTypes.Dose, SensorA),
                                                                           Triple(StandardItemTypes.StartTime, SensorA))
            ''' <summary>
            ''' Both fallbacks are single-item 1 x 1 profiles, which makes it easy to tell which one
            ''' was chosen.
            ''' </summary>
            Private Shared ReadOnly Fallback As ViewingProfile = CreateProfile("Fallback", 1, 1, Triple(StandardItemTypes.Generic, SensorA))
            Private Shared ReadOnly FallbackMammo As ViewingProfile = CreateProfile("Mammo", 1, 1, Triple(StandardItemTypes.Modality, SensorA))

            Public Sub New()
                MyBase.New(StandardDeviceTypes.Empty)
            End Sub

            Protected Overrides ReadOnly Property FallbackProfile As ViewingProfile
                Get
                    Return Fallback
                End Get
            End Property

            Protected Overrides ReadOnly Property FallbackProfileMammo As ViewingProfile
                Get
                    Return FallbackMammo
                End Get
            End Property

            ''' <summary>
            ''' The key lists A before B. The adjuster test passes B, EmptySensor, A and still gets
            ''' RadAB, so neither the sensor order nor the don't-care sensor affects the lookup.
            ''' </summary>
            Protected Overrides Function InitProfileMap() As Dictionary(Of ModeSensorsTupel, ViewingProfile)
                Dim key As New ModeSensorsTupel With {.SensorMode = MeasurementCharacteristic.Rad,
                                                      .SensorList = New List(Of SensorType) From {SensorA, SensorB}}
                Return New Dictionary(Of ModeSensorsTupel, ViewingProfile) From {{key, RadAB}}
            End Function

            ''' <summary>
            ''' EmptySensor is declared don't-care here, which is why passing it to
            ''' AdjustProfileToSensors does not change the match.
            ''' </summary>
            Protected Overrides Function CreateDontCareSensors() As List(Of SensorType)
                Return New List(Of SensorType) From {StandardSensorTypes.EmptySensor}
            End Function
        End Class
    End Class
End Namespace
