Imports System.Collections.ObjectModel
Imports Obdedex.MeasurementFramework.Algorithms
Imports Obdedex.MeasurementFramework.Algorithms.Management
Imports Obdedex.MeasurementFramework.Measurement
Imports Obdedex.MeasurementFramework.Types
Imports Obdedex.MeasurementFramework.Units
Imports Obdedex.MeasurementFramework.Values

Namespace Obdedex.MeasurementFramework.Formats
    ''' <summary>
    ''' Builds the calculators of the ROI values, each tied to the collection it fills. Every call
    ''' builds new algorithm instances, so no cache is shared between two ROI updates. The result
    ''' item types here only carry the result label; each result gets the item type
    ''' ItemTypeCacher builds from that label and its source wave.
    ''' </summary>
    Public Class RoiAlgorithmCalculatorBuilder

#Region "Result labels and item types"

        ''' <summary>
        ''' Visual Basic runs shared field initializers in the order they are written, so Labels
        ''' must stay above the item types below, which read it; moved lower, it would still be
        ''' Nothing when they are built.
        ''' </summary>
        Private Shared ReadOnly Labels As FixedLabelResourceManager = CreateLabels()

        ''' <summary>
        ''' Each result kind gets a fixed id, so its item type is the same in every run. Each id
        ''' must differ from the other thirteen. The identifier passed to LabelResource must be one
        ''' that CreateLabels adds.
        ''' </summary>
        Private Shared ReadOnly AverageItemType As New ItemType(New Guid("0E7C2A61-5B3D-4C8E-9F14-6A2B7D3E8C01"), Labels.LabelResource("RoiAverage"))
        Private Shared ReadOnly IntegralItemType As New ItemType(New Guid("0E7C2A61-5B3D-4C8E-9F14-6A2B7D3E8C02"), Labels.LabelResource("RoiIntegral"))
        Private Shared ReadOnly ValueAtBeginItemType As New ItemType(New Guid("0E7C2A61-5B3D-4C8E-9F14-6A2B7D3E8C03"), Labels.LabelResource("RoiValueAtBegin"))
        Private Shared ReadOnly ValueAtEndItemType As New ItemType(New Guid("0E7C2A61-5B3D-4C8E-9F14-6A2B7D3E8C04"), Labels.LabelResource("RoiValueAtEnd"))
        Private Shared ReadOnly PeakAverageItemType As New ItemType(New Guid("0E7C2A61-5B3D-4C8E-9F14-6A2B7D3E8C05"), Labels.LabelResource("RoiPeakAverage"))
        Private Shared ReadOnly PeakKvAverageItemType As New ItemType(New Guid("0E7C2A61-5B3D-4C8E-9F14-6A2B7D3E8C06"), Labels.LabelResource("RoiPeakKvAverage"))
        Private Shared ReadOnly ValueMaxItemType As New ItemType(New Guid("0E7C2A61-5B3D-4C8E-9F14-6A2B7D3E8C07"), Labels.LabelResource("RoiValueMax"))
        Private Shared ReadOnly ValueMinItemType As New ItemType(New Guid("0E7C2A61-5B3D-4C8E-9F14-6A2B7D3E8C08"), Labels.LabelResource("RoiValueMin"))
        Private Shared ReadOnly PulseCountItemType As New ItemType(New Guid("0E7C2A61-5B3D-4C8E-9F14-6A2B7D3E8C09"), Labels.LabelResource("RoiPulseCount"))
        Private Shared ReadOnly PulseFrequencyItemType As New ItemType(New Guid("0E7C2A61-5B3D-4C8E-9F14-6A2B7D3E8C0A"), Labels.LabelResource("RoiPulseFrequency"))
        Private Shared ReadOnly PulsePeriodItemType As New ItemType(New Guid("0E7C2A61-5B3D-4C8E-9F14-6A2B7D3E8C0B"), Labels.LabelResource("RoiPulsePeriod"))
        Private Shared ReadOnly PulseWidthItemType As New ItemType(New Guid("0E7C2A61-5B3D-4C8E-9F14-6A2B7D3E8C0C"), Labels.LabelResource("RoiPulseWidth"))
        Private Shared ReadOnly PulseDurationItemType As New ItemType(New Guid("0E7C2A61-5B3D-4C8E-9F14-6A2B7D3E8C0D"), Labels.LabelResource("RoiPulseDuration"))
        Private Shared ReadOnly PulseDutyCycleItemType As New ItemType(New Guid("0E7C2A61-5B3D-4C8E-9F14-6A2B7D3E8C0E"), Labels.LabelResource("RoiPulseDutyCycle"))

        ''' <summary>
        ''' The texts go in front of the source wave's texts (see ItemTypeCacher.GetLabel), so
        ''' "Average" and "Dose rate" give "Average Dose rate".
        ''' </summary>
        Private Shared Function CreateLabels() As FixedLabelResourceManager
            ' The arguments are identifier, normal text, long text, short text and description,
            ' the order in which ItemTypeCacher.GetLabel passes them. GetLabel adds a space after
            ' each text, so a result label with the identifier "RoiAverage" and a source with the
            ' identifier "X" give the derived identifier "RoiAverage_X".
            Dim labels As New FixedLabelResourceManager()
            labels.AddOrSetLabel("RoiAverage", "Average", "ROI average", "Avg.", "Mean value in the ROI of")
            labels.AddOrSetLabel("RoiIntegral", "Integral", "ROI integral", "Int.", "Integral over the ROI of")
            labels.AddOrSetLabel("RoiValueAtBegin", "Begin", "Value at ROI begin", "Begin", "Value at the begin of the ROI of")
            labels.AddOrSetLabel("RoiValueAtEnd", "End", "Value at ROI end", "End", "Value at the end of the ROI of")
            labels.AddOrSetLabel("RoiPeakAverage", "Average peak", "ROI average peak", "Peak", "Mean pulse maximum in the ROI of")
            labels.AddOrSetLabel("RoiPeakKvAverage", "Average kV peak", "ROI average kV peak", "kVp", "Mean pulse maximum in the ROI of")
            labels.AddOrSetLabel("RoiValueMax", "Maximum", "ROI maximum", "Max.", "Largest value in the ROI of")
            labels.AddOrSetLabel("RoiValueMin", "Minimum", "ROI minimum", "Min.", "Smallest value in the ROI of")
            labels.AddOrSetLabel("RoiPulseCount", "Pulse count", "ROI pulse count", "Pulses", "Number of pulses in the ROI of")
            labels.AddOrSetLabel("RoiPulseFrequency", "Pulse frequency", "ROI pulse frequency", "Freq.", "Pulse frequency in the ROI of")
            labels.AddOrSetLabel("RoiPulsePeriod", "Pulse period", "ROI pulse period", "Period", "Mean pulse period in the ROI of")
            labels.AddOrSetLabel("RoiPulseWidth", "Pulse width", "ROI pulse width", "Width", "Mean pulse width in the ROI of")
            ' The short text "FWHM" is what shows in front of the source wave's short label when
            ' space is tight.
            labels.AddOrSetLabel("RoiPulseDuration", "Pulse duration", "ROI pulse duration (FWHM)", "FWHM", "Mean pulse duration at half maximum in the ROI of")
            labels.AddOrSetLabel("RoiPulseDutyCycle", "Duty cycle", "ROI duty cycle", "Duty", "Pulse width per period in the ROI of")
            Return labels
        End Function

#End Region

#Region "Calculators"

        ''' <summary>
        ''' Mean of the samples of every wave.
        ''' </summary>
        Public Function GetAverageCalculators(target As ObservableFormattedMeasurementItemCollection) As IEnumerable(Of RoiAlgorithmCalculator)
            ' A new algorithm instance is made on every call, so no calculator list shares state
            ' with another. The single calculator is still returned as a one-element array to
            ' match the other builders.
            Return {CreateCalculator(New WaveAverageAlgorithm(), AverageItemType, AllWaves(), target)}
        End Function

        ''' <summary>
        ''' Integral of every wave whose unit the translator knows (dose rate gives dose).
        ''' </summary>
        Public Function GetIntegralCalculators(target As ObservableFormattedMeasurementItemCollection) As IEnumerable(Of RoiAlgorithmCalculator)
            ' The unit translator is built fresh for each algorithm instance.
            Return {CreateCalculator(New WaveIntegralAlgorithm(GetIntegralUnitTranslator()), IntegralItemType, AllWaves(), target)}
        End Function

        ''' <summary>
        ''' Every wave passes the filter. The waves the factory receives are already cut to the ROI
        ''' time range by RoiAsyncRunner.
        ''' </summary>
        Public Function GetValueAtBeginCalculators(target As ObservableFormattedMeasurementItemCollection) As IEnumerable(Of RoiAlgorithmCalculator)
            Return {CreateCalculator(New WaveValueAtBeginAlgorithm(), ValueAtBeginItemType, AllWaves(), target)}
        End Function

        ''' <summary>
        ''' This is built like the value-at-begin calculator, except that it uses the end algorithm
        ''' and its own item type.
        ''' </summary>
        Public Function GetValueAtEndCalculators(target As ObservableFormattedMeasurementItemCollection) As IEnumerable(Of RoiAlgorithmCalculator)
            Return {CreateCalculator(New WaveValueAtEndAlgorithm(), ValueAtEndItemType, AllWaves(), target)}
        End Function

        ''' <summary>
        ''' Mean pulse maximum of every wave that is not a voltage.
        ''' </summary>
        Public Function GetPeakAverageCalculators(target As ObservableFormattedMeasurementItemCollection) As IEnumerable(Of RoiAlgorithmCalculator)
            ' This has its own PulseDetectionAlgorithm, separate from the one in
            ' GetPulseCalculators. Its filter and the one in GetPeakKvAverageCalculators are built
            ' from the same GetVoltUnits list; one excludes those units and the other includes
            ' them.
            Return {CreateCalculator(New PulseAverageMaxValueAlgorithm(New PulseDetectionAlgorithm()), PeakAverageItemType,
                                     New WaveAsOwnTriggerInputFactory(New FilterInputExcludeUnits(GetVoltUnits())), target)}
        End Function

        ''' <summary>
        ''' Mean pulse maximum of every voltage wave (V or kV).
        ''' </summary>
        Public Function GetPeakKvAverageCalculators(target As ObservableFormattedMeasurementItemCollection) As IEnumerable(Of RoiAlgorithmCalculator)
            ' The same algorithm chain as the non-voltage peak is used, but only waves in V or kV
            ' are kept, and the result carries the kV item type.
            Return {CreateCalculator(New PulseAverageMaxValueAlgorithm(New PulseDetectionAlgorithm()), PeakKvAverageItemType,
                                     New WaveAsOwnTriggerInputFactory(New FilterInputIncludeUnits(GetVoltUnits())), target)}
        End Function

        ''' <summary>
        ''' This uses the plain wave input over all waves, like the average.
        ''' </summary>
        Public Function GetValueMaxCalculators(target As ObservableFormattedMeasurementItemCollection) As IEnumerable(Of RoiAlgorithmCalculator)
            Return {CreateCalculator(New WaveMaxValueAlgorithm(), ValueMaxItemType, AllWaves(), target)}
        End Function

        ''' <summary>
        ''' This mirrors the maximum calculator with the minimum algorithm.
        ''' </summary>
        Public Function GetValueMinCalculators(target As ObservableFormattedMeasurementItemCollection) As IEnumerable(Of RoiAlgorithmCalculator)
            Return {CreateCalculator(New WaveMinValueAlgorithm(), ValueMinItemType, AllWaves(), target)}
        End Function

        ''' <summary>
        ''' Pulse count, frequency, period, width, duration at half maximum and duty cycle of every
        ''' wave. All six share one pulse detection, so each wave is evaluated once.
        ''' </summary>
        Public Function GetPulseCalculators(target As ObservableFormattedMeasurementItemCollection) As IEnumerable(Of RoiAlgorithmCalculator)
            ' One detection instance feeds count, period, width and duration. Period and width are
            ' each shared again, by frequency and duty cycle. Because the builder creates them on
            ' each call, the sharing stays inside one calculator list.
            Dim detection As New PulseDetectionAlgorithm()
            Dim period As New PulsePeriodDurationAlgorithm(detection)
            Dim width As New PulseAverageWidthAlgorithm(detection)
            ' One input factory serves all six calculators. It holds only its filter, and
            ' MakeInputs builds a new list on every call.
            Dim inputFactory As New WaveAsOwnTriggerInputFactory(New FilterInputIncludeAll())

            ' RoiAsyncRunner runs the calculators in this order, and each one sees the results of
            ' those before it.
            Return {
                CreateCalculator(New PulseCountAlgorithm(detection), PulseCountItemType, inputFactory, target),
                CreateCalculator(New PulseFrequencyAlgorithm(period), PulseFrequencyItemType, inputFactory, target),
                CreateCalculator(period, PulsePeriodItemType, inputFactory, target),
                CreateCalculator(width, PulseWidthItemType, inputFactory, target),
                CreateCalculator(New PulseAverageDurationAlgorithm(detection), PulseDurationItemType, inputFactory, target),
                CreateCalculator(New PulseDutyCycleAlgorithm(width, period), PulseDutyCycleItemType, inputFactory, target)
            }
        End Function

#End Region

#Region "Helpers"

        ''' <summary>
        ''' Wraps the algorithm, the result item type and the input factory in one ROI factory. It
        ''' then pairs that factory with the collection its formatted results go to.
        ''' </summary>
        Private Shared Function CreateCalculator(algorithm As IAlgorithmBase, resultItemType As ItemType, inputFactory As IMakeInputs,
                                                 target As ObservableFormattedMeasurementItemCollection) As RoiAlgorithmCalculator
            Return New RoiAlgorithmCalculator(New MeasurementItemFromAlgorithmFactoryForRoi(algorithm, resultItemType, inputFactory), target)
        End Function

        ''' <summary>
        ''' A new input factory is made per call. It gives plain wave inputs, unlike
        ''' WaveAsOwnTriggerInputFactory, which adds a trigger and a threshold.
        ''' </summary>
        Private Shared Function AllWaves() As IMakeInputs
            Return New WaveAlgorithmInputFactory(New FilterInputIncludeAll())
        End Function

        ''' <summary>
        ''' Dose rate integrates to dose.
        ''' </summary>
        Private Shared Function GetIntegralUnitTranslator() As IDictionary(Of AtomUnit, AtomUnit)
            ' Only the Gy/s to Gy pair is listed.
            Return New Dictionary(Of AtomUnit, AtomUnit) From {
                {StandardUnits.GrayPerSecond, StandardUnits.Gray}
            }
        End Function

        Private Shared Function GetVoltUnits() As AtomUnit()
            Dim volt = StandardUnits.Volt
            ' The kilovolt unit copies the volt's name, symbol and inner units and adds the kilo
            ' prefix. This way the filters receive a list that holds both V and kV.
            Dim kiloVolt As New Unit(volt.Name, volt.Symbol, New SIMetricPrefix(MetricPrefix.Kilo), volt.InnerUnits.ToArray())
            Return {volt, kiloVolt}
        End Function

#End Region

        ''' <summary>
        ''' Makes one pulse input per filtered cut wave. Each wave is its own trigger over its whole
        ''' length, and the threshold 0 lets the detection choose it from the wave's mean.
        ''' </summary>
        Private Class WaveAsOwnTriggerInputFactory
            Inherits InputFactory(Of WaveTriggerWaveAndDoubleAlgorithmInput)

            ''' <summary>
            ''' This filter decides which cut waves get a pulse input. GetPulseCalculators keeps all
            ''' waves, while the peak builders include or exclude voltage units.
            ''' </summary>
            Private ReadOnly _waveFilter As IFilterMeasurementItems

            Public Sub New(waveFilter As IFilterMeasurementItems)
                _waveFilter = waveFilter
            End Sub

            ''' <summary>
            ''' The result has one tuple for each filtered item whose result is a ValueOfWave. With
            ''' no cut waves, or none that pass, the collection is empty.
            ''' </summary>
            Public Overrides Function MakeInputs(measurement As SingleMeasurement, alreadyCalculatedResults As IEnumerable(Of MeasurementItem), cuttedWaves As IEnumerable(Of MeasurementItem)) As ReadOnlyCollection(Of Tuple(Of WaveTriggerWaveAndDoubleAlgorithmInput, ResultSensorAndDevice))
                Dim result As New List(Of Tuple(Of WaveTriggerWaveAndDoubleAlgorithmInput, ResultSensorAndDevice))
                For Each item In _waveFilter.Filter(cuttedWaves)
                    ' Items whose result is not a wave are skipped without any error.
                    Dim wave = TryCast(item.Result, ValueOfWave)
                    If wave IsNot Nothing Then
                        ' The threshold carries the wave's own unit, which the detection requires.
                        Dim threshold As New ValueOfDouble(0, wave.SignificantDigits, wave.Unit)
                        ' The same wave is passed as the trigger and as the measured wave, so the
                        ' whole wave length is evaluated.
                        Dim input As New WaveTriggerWaveAndDoubleAlgorithmInput(threshold, wave)
                        ' The sensor, device and item type of the source wave go with each input,
                        ' so each result can be tied back to the wave it came from.
                        Dim source As New ResultSensorAndDevice(item.IdentifierTriple.SensorType, item.IdentifierTriple.DeviceType, item.IdentifierTriple.ItemType)
                        result.Add(Tuple.Create(input, source))
                    End If
                Next
                ' The list is returned in a read-only wrapper, so callers cannot add or remove
                ' inputs.
                Return New ReadOnlyCollection(Of Tuple(Of WaveTriggerWaveAndDoubleAlgorithmInput, ResultSensorAndDevice))(result)
            End Function
        End Class

    End Class
End Namespace
