Imports System.Collections.ObjectModel
Imports System.Windows
Imports Obdedex.MeasurementFramework.Formats
Imports Obdedex.MeasurementFramework.Formats.Rendering
Imports Obdedex.MeasurementFramework.Measurement
Imports Obdedex.MeasurementFramework.Types
Imports Obdedex.MeasurementFramework.Units
Imports Obdedex.MeasurementFramework.Values

Namespace Obdedex.MeasurementFramework.Tests

    Public Class GraphTests

        ''' <summary>
        ''' Items differ only by item type because sensor and device are the empty ones; each test
        ''' uses distinct item types so no two items in one collection share a triple.
        ''' </summary>
        Private Shared Function Item(itemType As ItemType, result As ValueBase) As MeasurementItem
            Return New MeasurementItem(result, New MeasurementItemIdentifierTriple(itemType, StandardSensorTypes.EmptySensor, StandardDeviceTypes.Empty))
        End Function

        Private Shared Function Items(ParamArray measurementItems As MeasurementItem()) As MeasurementItemCollection
            Dim collection As New MeasurementItemCollection()
            collection.AddRange(measurementItems)
            Return collection
        End Function

        Private Shared Function Wave(ParamArray samples As Single()) As WaveData
            Return New WaveData(samples, 0, 1)
        End Function

        ''' <summary>
        ''' Renders a point list as "x,y" pairs separated by spaces in the invariant culture, which
        ''' gives a compact text to compare in the renderer tests.
        ''' </summary>
        Private Shared Function Points(list As Collection(Of Point)) As String
            Return String.Join(" ", list.Select(Function(p) String.Format(Globalization.CultureInfo.InvariantCulture, "{0},{1}", p.X, p.Y)))
        End Function

#Region "SplitInViewGroups"

        <Fact>
        Public Sub SplitInViewGroups_PutsItemsOfOneUnitIntoOneGroup()
            Dim waveInVolt = Item(StandardItemTypes.Dose, New ValueOfWave(Wave(1, 2), 3, StandardUnits.Volt))
            Dim doubleInVolt = Item(StandardItemTypes.Duration, New ValueOfDouble(4, 3, StandardUnits.Volt))
            Dim doubleInSecond = Item(StandardItemTypes.StartTime, New ValueOfDouble(5, 3, StandardUnits.Second))
            Dim text = Item(StandardItemTypes.Modality, New ValueOfString("x"))

            ' The wave and the double share the volt unit and so share a group. The second item
            ' and the text item each end up alone, giving three groups.
            Dim groups = New SplitInViewGroups(Items(waveInVolt, doubleInVolt, doubleInSecond, text)).GetGroups()

            Assert.Equal(3, groups.Count)
            Dim voltGroup = groups.Single(Function(g) g.Contains(waveInVolt))
            Assert.Equal(2, voltGroup.Count)
            Assert.True(voltGroup.Contains(doubleInVolt))
            Assert.Equal(1, groups.Single(Function(g) g.Contains(doubleInSecond)).Count)
            Assert.Equal(1, groups.Single(Function(g) g.Contains(text)).Count)
        End Sub

        <Fact>
        Public Sub SplitInViewGroups_SeparatesDifferentGroupPairsAndRejectsContradictingRules()
            Dim dose = Item(StandardItemTypes.Dose, New ValueOfDouble(1, 3, StandardUnits.Volt))
            Dim duration = Item(StandardItemTypes.Duration, New ValueOfDouble(2, 3, StandardUnits.Volt))
            ' Both items are in volt, so without rules they would share a group; this pair is
            ' passed as the rule that keeps them apart.
            Dim pair = {Tuple.Create(StandardItemTypes.Dose, StandardItemTypes.Duration)}
            Dim none = New Tuple(Of ItemType, ItemType)() {}

            ' With the Dose–Duration pair given as the second argument, the two volt items are
            ' split into two single-item groups.
            Dim groups = New SplitInViewGroups(Items(dose, duration), pair, none).GetGroups()
            Assert.Equal(2, groups.Count)
            Assert.True(groups.All(Function(g) g.Count = 1))
            ' A partner that is absent does not let an item join a group holding another partner.
            Dim withAbsentPartner = {pair(0), Tuple.Create(StandardItemTypes.Dose, StandardItemTypes.StartTime)}
            ' Duration comes first here, and Dose also has a pair with StartTime, which is not in
            ' the collection; the result is still two groups.
            Assert.Equal(2, New SplitInViewGroups(Items(duration, dose), withAbsentPartner, none).GetGroups().Count)

            ' The same pair is given in both rule lists. The constructor accepts this; the
            ' contradiction is only raised when GetGroups runs.
            Dim contradicting = New SplitInViewGroups(Items(dose, duration), pair, pair)
            Assert.Throws(Of Formats.FormatException)(Sub() contradicting.GetGroups())
        End Sub

#End Region

#Region "ViewGroupData"

        <Fact>
        Public Sub ViewGroupData_ZoomsAroundTheCentreClampsValuesAndResets()
            ' The arguments are time minimum and maximum, then value minimum and maximum, as the
            ' assertions after the reset show.
            Dim view As New ViewGroupData(0, 10, 0, 10)
            Dim changes As Integer = 0
            ' The counter checks that each zoom and the reset raise ViewPortChanged exactly once:
            ' three raises in all.
            AddHandler view.ViewPortChanged, Sub() changes += 1

            ' The first factor acts on values and the second on time. Time width 10/4 = 2.5 around
            ' 5 gives 3.75..6.25. Value width 10/2 = 5 gives 2.5..7.5.
            view.ZoomCentered(2, 4)
            Assert.Equal({3.75, 6.25, 2.5, 7.5}, {view.MinTime, view.MaxTime, view.MinValue, view.MaxValue})

            ' Zooming out leaves time free but keeps the values inside the original range.
            view.ZoomCentered(0.25, 0.125)
            ' Factors multiply: time 4 × 0.125 = 0.5 gives a width of 20, so −5..15. Values 2 ×
            ' 0.25 = 0.5 would also give −5..15, but they are clamped to the original 0..10.
            Assert.Equal({-5.0, 15.0, 0.0, 10.0}, {view.MinTime, view.MaxTime, view.MinValue, view.MaxValue})
            Assert.Equal(0.5, view.ZoomFactorTime)

            view.ViewPortReset()
            Assert.Equal({0.0, 10.0, 0.0, 10.0}, {view.MinTime, view.MaxTime, view.MinValue, view.MaxValue})
            Assert.Equal(1.0, view.ZoomFactorValue)
            Assert.Equal(3, changes)
            Assert.False(view.Equals(Nothing))

            ' A zoom factor of zero is rejected.
            Assert.Throws(Of ArgumentException)(Sub() view.ZoomCentered(0, 1))
        End Sub

        <Fact>
        Public Sub ViewGroupData_ShowsNegativeValuesOnlyWhenAskedTo()
            ' The minimum of −5 is reported as 0 until negative values are switched on.
            Dim view As New ViewGroupData(0, 1, -5, 10)
            Assert.Equal(0.0, view.MinValue)
            ' The clone keeps the original −5 as its data minimum and shows it once negatives are
            ' switched on for the copy.
            Dim copy = DirectCast(view.Clone(), ViewGroupData)
            copy.HandleNegativeValuesToo = True
            Assert.Equal(-5.0, copy.MinValue)

            view.HandleNegativeValuesToo = True
            Assert.Equal(-5.0, view.MinValue)
            ' With negatives shown, the normalized range runs from −1e9 to +1e9.
            Assert.Equal(-1000000000, view.NormalizedMinValue)
            Assert.Equal(1000000000, view.NormalizedMaxValue)
        End Sub

        <Fact>
        Public Sub ViewGroupData_SetViewPortTakesNormalizedValues()
            Dim view As New ViewGroupData(0, 10, -5, 10) With {.HandleNegativeValuesToo = True}

            ' Times and values are given in reverse order and are sorted. Normalized +5e8 is half
            ' of the positive side (max 10), giving 5. Normalized −5e8 is half of the negative
            ' side (min −5), giving −2.5.
            view.SetViewPort(8, 2, 500000000, -500000000)

            Assert.Equal({2.0, 8.0, -2.5, 5.0}, {view.MinTime, view.MaxTime, view.MinValue, view.MaxValue})
            Assert.Equal(500000000, view.NormalizedMaxValue)
            Assert.Equal(-500000000, view.NormalizedMinValue)
        End Sub

#End Region

#Region "GlobalViewPortData, DipNormalizer"

        <Fact>
        Public Sub GlobalViewPortData_UnitesTheVisibleRangesAndTheDataExtentOfAllGroups()
            Dim first As New ViewGroupData(10, 20, 0, 100)
            Dim second As New ViewGroupData(12, 30, -1, 4) With {.HandleNegativeValuesToo = True}
            ' The global view port combines both groups. Only the second group shows negatives,
            ' yet that is enough for the shared normalized range to reach −1e9.
            Dim viewPort As New GlobalViewPortData({first, second})

            ' The visible time range is the union of both groups: 10..30.
            Assert.Equal({10.0, 30.0}, {viewPort.MinTime, viewPort.MaxTime})
            Assert.Equal({-1000000000, 1000000000}, {viewPort.NormalizedValueMin, viewPort.NormalizedValueMax})

            ' First group: time 10..20 zoomed ×2 around 15 gives 12.5..17.5, and values 0..100
            ' give 25..75, which normalizes to 7.5e8. Second group: 12..30 gives 16.5..25.5. The
            ' union is 12.5..25.5.
            first.ZoomCentered(2, 2)
            second.ZoomCentered(2, 2)
            Assert.Equal({12.5, 25.5}, {viewPort.MinTime, viewPort.MaxTime})
            Assert.Equal(750000000, viewPort.NormalizedValueMax)
            ' The Extend values keep the full data extent of all groups whatever the zoom.
            Assert.Equal({10.0, 30.0}, {viewPort.ExtendMinTime, viewPort.ExtendMaxTime})
            Assert.Equal(1000000000, viewPort.ExtendNormalizedValueMax)

            ' An empty group list gives a MaxTime of 0.
            Assert.Equal(0.0, New GlobalViewPortData(New ViewGroupData() {}).MaxTime)
        End Sub

        <Fact>
        Public Sub DipNormalizer_ConvertsBetweenPixelsTimeAndNormalizedValues()
            Dim dip As New DipNormalizer(New GlobalViewPortData({New ViewGroupData(10, 20, 0, 100)}))

            ' Pixel 125 of 500 across times 10..20: 10 + 125/500 × 10 = 12.5. A time range of 2
            ' out of 10 is 100 px.
            Assert.Equal(12.5, dip.GetTimePoint(125, 500))
            Assert.Equal(125.0, dip.GetDeviceIndependentPixelForTime(12.5, 500))
            Assert.Equal(100.0, dip.GetDeviceIndependentPixelRangeForTimeRange(2, 500))

            ' The vertical axis is inverted: pixel 0 is the top of the normalized range.
            Assert.Equal(750000000, dip.GetNormalizedValue(50, 200))
            Assert.Equal(50.0, dip.GetDeviceIndependentPixelForValue(750000000, 200), 6)
            Assert.Equal(250000000, dip.GetNormalizedValueRange(50, 200))
            Assert.Equal(50.0, dip.GetDeviceIndependentPixelRangeForValueRange(250000000, 200), 6)

            ' A view without time extent maps every time to pixel 0.
            Dim flat As New DipNormalizer(New GlobalViewPortData({New ViewGroupData(3, 3, 0, 1)}))
            Assert.Equal(0.0, flat.GetDeviceIndependentPixelForTime(7, 500))
        End Sub

#End Region

#Region "Renderers"

        <Fact>
        Public Sub WaveRenderDataLoop_SplitsTheLineWhereItLeavesTheView()
            ' Time 0..6 on 600 px, values zoomed to 2.5..7.5 on 100 px: 10 lies above the view.
            Dim view As New ViewGroupData(0, 6, 0, 10)
            ' Values are zoomed ×2 and time is unchanged. On 600×100 px a time step is 100 px;
            ' value 5 sits at y 50, and value 10 at 100 − (10 − 2.5)/5 × 100 = −50.
            view.ZoomCentered(2, 1)
            Dim data = Wave(5, 10, 10, 5, 10, 10, 5)
            Dim renderer As New WaveGraphRenderer(view)

            ' A small wave needs no preview, so only the render size is taken.
            Assert.Empty(renderer.RenderPreviewData(New Size(600, 100), data, False))

            ' The indices run 0 to 6 in steps of 1. Each list keeps the first outside point on
            ' each side of a visible run so the line reaches the border; the segment between the
            ' two outside points at times 1 and 2 is dropped.
            Dim lists = New WaveRenderDataLoop(data, renderer).Render(New RenderIndices(0, 6, 1))
            Assert.Equal({"0,50 100,-50", "200,-50 300,50 400,-50", "500,-50 600,50"}, lists.Select(Function(l) Points(l)))
            ' Two renders of the same input are expected to give equal hash codes.
            Assert.Equal(lists.GetHashCode(), New WaveRenderDataLoop(data, renderer).Render(New RenderIndices(0, 6, 1)).GetHashCode())

            ' With a step the last index is still taken, and a lone visible point is kept.
            Dim stepped = New WaveRenderDataLoop(data, renderer).Render(New RenderIndices(0, 6, 4))
            Assert.Equal({"0,50 400,-50 600,50"}, stepped.Select(Function(l) Points(l)))
            Dim lone = New WaveRenderDataLoop(data, renderer).Render(New RenderIndices(3, 3, 1))
            Assert.Equal({"300,50"}, lone.Select(Function(l) Points(l)))
        End Sub

        <Fact>
        Public Sub TimeIntervalRenderer_GivesTheBandOfTheIntervalOverTheFullHeight()
            Dim renderer As New TimeIntervalRenderer(New ViewGroupData(0, 4, 0, 10))

            ' Times 0..4 on 400 px put the interval 1..3 at x 100..300; the band spans the full
            ' height, 0..100.
            Dim lists = renderer.RenderData(New Size(400, 100), New TimeIntervalData(1, 3))

            Assert.Equal({"100,0 300,100"}, lists.Select(Function(l) Points(l)))
        End Sub

#End Region

    End Class

End Namespace
