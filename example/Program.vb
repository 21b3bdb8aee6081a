Imports System.Collections.ObjectModel
Imports System.Globalization
Imports System.IO
Imports System.IO.Abstractions
Imports Obdedex.MeasurementFramework.Algorithms
Imports Obdedex.MeasurementFramework.Algorithms.Management
Imports Obdedex.MeasurementFramework.Formats
Imports Obdedex.MeasurementFramework.Measurement
Imports Obdedex.MeasurementFramework.Session
Imports Obdedex.MeasurementFramework.Types
Imports Obdedex.MeasurementFramework.Units
Imports Obdedex.MeasurementFramework.Values

''' <summary>
''' The caller's own configuration of a virtual measurement: which items a measurement cut out of
''' a time window keeps, and which algorithms run over its cut waves. A host application would
''' build one like this.
''' </summary>
Public Class ExampleConfiguration
    Implements IParametrizeAVirtualMeasurement

    ''' <summary>
    ''' Main stores the 2 s length under this same item type.
    ''' </summary>
    Public ReadOnly Property DurationItemType As ItemType Implements IParametrizeAVirtualMeasurement.DurationItemType
        Get
            Return StandardItemTypes.Duration
        End Get
    End Property

    ''' <summary>
    ''' Only the serial number and modality are carried over, and Main stores both. A new list is
    ''' built on each read, so callers never share one instance.
    ''' </summary>
    Public ReadOnly Property ItemTypesToCopy As ReadOnlyCollection(Of ItemType) Implements IParametrizeAVirtualMeasurement.ItemTypesToCopy
        Get
            Return New List(Of ItemType) From {StandardItemTypes.SerialNumber, StandardItemTypes.Modality}.AsReadOnly()
        End Get
    End Property

    Public ReadOnly Property ParametrizedAlgorithms As ReadOnlyCollection(Of MeasurementItemFromAlgorithmFactory) Implements IParametrizeAVirtualMeasurement.ParametrizedAlgorithms
        Get
            ' Dose = integral of the dose-rate wave; the unit translator maps Gy/s to Gy.
            Dim toDose As New Dictionary(Of AtomUnit, AtomUnit) From {{StandardUnits.GrayPerSecond, StandardUnits.Gray}}
            ' Both factories share this one input source, which passes only Generic items on, so
            ' only the dose-rate wave that Main stores as Generic reaches the algorithms.
            Dim waves As New WaveAlgorithmInputFactory(New FilterInputIncludeItemTypes(StandardItemTypes.Generic))
            ' The second factory passes the maximum-value algorithm into the FWHM interval
            ' algorithm and files its result under the TimePoint item type.
            Return New List(Of MeasurementItemFromAlgorithmFactory) From {
                New MeasurementItemFromAlgorithmFactory(New WaveIntegralAlgorithm(toDose), StandardItemTypes.Dose, waves),
                New MeasurementItemFromAlgorithmFactory(New WaveFWHMIntervalAlgorithm(New WaveMaxValueAlgorithm()), StandardItemTypes.TimePoint, waves)
            }.AsReadOnly()
        End Get
    End Property

    ' The profile-ROI flags are not used by MeasurementExtractor.
    Public ReadOnly Property IsComboModeEnabledItemType As ItemType Implements IParametrizeAVirtualMeasurement.IsComboModeEnabledItemType
        Get
            Return StandardItemTypes.Empty
        End Get
    End Property

    Public ReadOnly Property IsExtendedMeasurementItemType As ItemType Implements IParametrizeAVirtualMeasurement.IsExtendedMeasurementItemType
        Get
            Return StandardItemTypes.Empty
        End Get
    End Property

    Public ReadOnly Property PreMainSignalIntervalItemType As ItemType Implements IParametrizeAVirtualMeasurement.PreMainSignalIntervalItemType
        Get
            Return StandardItemTypes.Empty
        End Get
    End Property
End Class

Module Program

    Function Main() As Integer
        ' The invariant culture keeps "." as the decimal separator in all printed numbers,
        ' whatever the machine's settings.
        Dim culture As CultureInfo = CultureInfo.InvariantCulture
        ' All four items use this empty sensor and the empty device, so their identifiers differ
        ' only by item type.
        Dim sensor As SensorType = StandardSensorTypes.EmptySensor
        Dim device As DeviceType = StandardDeviceTypes.Empty

        ' A measurement of 2 s: a dose-rate wave sampled every 10 ms with a 1 s pulse of 5 Gy/s.
        Dim measurement As New SingleMeasurement()
        Dim manipulator As New MeasurementManipulator(measurement)
        ' There are 200 samples. Indices 50 to 149 hold 5 and the rest hold 0, so 100 samples are
        ' set. With a start of 0 and a step of 0.01 s, the pulse runs from 0.5 s to 1.5 s.
        Dim samples As Single() = Enumerable.Range(0, 200).Select(Function(i) If(i >= 50 AndAlso i < 150, 5.0F, 0.0F)).ToArray()
        manipulator.SetOrAddMeasurementItem(StandardItemTypes.Generic, sensor, device, New ValueOfWave(New WaveData(samples, 0.0, 0.01), 3, StandardUnits.GrayPerSecond))
        manipulator.SetOrAddMeasurementItem(StandardItemTypes.Duration, sensor, device, New ValueOfDouble(2.0, 3, StandardUnits.Second))
        manipulator.SetOrAddMeasurementItem(StandardItemTypes.SerialNumber, sensor, device, New ValueOfString("SN 4711"))
        manipulator.SetOrAddMeasurementItem(StandardItemTypes.Modality, sensor, device, New ValueOfString("Rad"))
        manipulator.SetState(MeasurementState.Finished)
        Print("Measurement", measurement, culture)

        ' Cut the window 0.25 s .. 1.25 s out of it and run the configured algorithms on the cut wave.
        Dim extract As SingleMeasurement = New MeasurementExtractor(measurement, New ExampleConfiguration()).CreateFromRoi(0.25, 1.25)
        ' Of the pulse, 0.5 s to 1.25 s lies inside the cut window. That is 0.75 s at 5 Gy/s, or
        ' 3.75 Gy.
        Print("Virtual measurement 0.25 s .. 1.25 s", extract, culture)

        ' Save both as a session zip file and open it again.
        Dim fileName As String = Path.Combine(Path.GetTempPath(), "example-session.zip")
        Dim collection As New MeasurementCollection()
        collection.Items.Add(measurement)
        collection.Items.Add(extract)
        ' The collection holds the original measurement first and the cut one second. The later
        ' comparison relies on this order.
        Dim session As New MeasurementSession(collection, Nothing, "Example session")
        ' The FileSystem class from System.IO.Abstractions writes to the real disk, at the temp
        ' path built above.
        session.SaveAs(New FileSystem(), fileName)
        Dim reopened As MeasurementSession = MeasurementSession.Open(fileName)
        ' This counts the items of all reopened measurements together, not per measurement.
        Dim count As Integer = reopened.Measurements.Items.Sum(Function(m) m.MeasurementItemCollection.Count)
        ' Zip pairs reopened and saved measurements by position. SequenceEqual then compares their
        ' items one by one, in order.
        Dim equal As Boolean = reopened.Measurements.Items.Zip(collection.Items, Function(a, b) a.MeasurementItemCollection.SequenceEqual(b.MeasurementItemCollection)).All(Function(same) same)
        Console.WriteLine("Opened '{0}' from {1}: {2} measurements, {3} items, equal to the saved ones: {4}",
                          reopened.Title, fileName, reopened.Measurements.Items.Count, count, equal)
        File.Delete(fileName)
        ' The exit code is 0 when every compared pair matched and 1 otherwise.
        Return If(equal, 0, 1)
    End Function

    ''' <summary>
    ''' Main calls this for both measurements. Waves and intervals get a plain summary, and every
    ''' other result goes through its standard format.
    ''' </summary>
    Private Sub Print(title As String, measurement As SingleMeasurement, culture As CultureInfo)
        Console.WriteLine(title)
        For Each item As MeasurementItem In measurement.MeasurementItemCollection
            Dim name As String = item.IdentifierTriple.ItemType.LabelResource.Label
            Dim text As String
            ' Waves and intervals are drawn by the WPF formats; here they are summarised.
            If TypeOf item.Result Is ValueOfWave Then
                Dim wave As WaveData = DirectCast(item.Result, ValueOfWave).Data
                ' Passing the culture to String.Format keeps the sample times invariant, the same
                ' as the formatted values.
                text = String.Format(culture, "wave of {0} samples, {1} s to {2} s", wave.Wave.Length, wave.StartTime, wave.EndTime)
            ElseIf TypeOf item.Result Is ValueOfTimeInterval Then
                Dim interval As TimeIntervalData = DirectCast(item.Result, ValueOfTimeInterval).Data
                text = String.Format(culture, "{0} s to {1} s", interval.StartTimeInSeconds, interval.StopTimeInSeconds)
            Else
                ' The format is chosen for each item. It returns the value text and the unit
                ' separately.
                Dim formatted = StandardFormatFactory.StandardFormats(item).FormatToStringRepresentation(item, culture)
                ' Trim drops the space that would otherwise trail a value without a unit, such as
                ' the serial number string.
                text = (formatted.Value & " " & formatted.Unit).Trim()
            End If
            ' The name is padded on the right to 28 characters, so the values line up in one
            ' column.
            Console.WriteLine("  {0,-28} {1}", name, text)
        Next
    End Sub

End Module
