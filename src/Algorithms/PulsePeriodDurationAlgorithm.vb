Imports Obdedex.MeasurementFramework.Algorithms.Management
Imports Obdedex.MeasurementFramework.Units
Imports Obdedex.MeasurementFramework.Values

Namespace Obdedex.MeasurementFramework.Algorithms

    ''' <summary>Calculates the duration of a pulse period.</summary>
    Public Class PulsePeriodDurationAlgorithm
        Inherits PulseDerivedResultAlgorithmOfValueOfDoubleWithPositivResultWithoutZero

        ''' <summary>Initializes a new instance of the <see cref="PulsePeriodDurationAlgorithm" /> class.</summary>
        ''' <param name="pulseDetection">The pulse detection algorithm.</param>
        Public Sub New(pulseDetection As PulseDetectionBase)
            MyBase.New(pulseDetection)
        End Sub

        ''' <inheritdoc cref="Algorithm{TInput,TResult}.CalculateInternal" />
        Protected Overrides Function CalculateInternal(input As WaveTriggerWaveAndDoubleAlgorithmInput) As ValueOfDouble
            ' The value starts at 0.0 only to carry the digits and unit; the period is written
            ' with SetData afterwards.
            Dim number = New ValueOfDouble(0.0, input.Number.SignificantDigits, GetResultUnit(input))
            Dim pulseData = PulseDetection.Calculate(input).Data
            Dim result = CalculatePeriodDuration(pulseData.Pulses)
            number.SetData(result)
            Return number
        End Function

        ''' <summary>Calculates the period duration in general.</summary>
        Friend Function CalculatePeriodDuration(pulses As IEnumerable(Of Pulse)) As Double
            ' NaN is returned when there are no pulses.
            Dim result = Double.NaN
            ' The span runs from the start of the second pulse to the start of the last one and is
            ' divided by the pulse count minus two. For example, five pulses starting at 0, 1, 2,
            ' 3 and 4 s give (4 - 1) / 3 = 1 s.
            If pulses.Count > 2 Then
                Dim overallPulsedWith = PulsedWidthWithoutFirstAndLastPulse(pulses)
                Dim pulseCount = pulses.Count - 2
                result = overallPulsedWith / pulseCount
            ElseIf pulses.Count = 2 Then
                ' With two pulses, the distance between their starts is one period.
                result = (PulsedWidthFromAll(pulses) / 1)
            ElseIf pulses.Count = 1 Then
                ' With one pulse, the period is taken as twice its width. For example, a range
                ' from 0.010 to 0.014 s with 0.001 s sampling gives (0.004 + 0.001) * 2 = 0.010 s.
                result = FirstPulseWidth(pulses) * 2
            End If
            Return result
        End Function

        ''' <inheritdoc cref="Algorithm{TInput,TResult}.GetResultUnitInternal" />
        Protected Overrides Function GetResultUnitInternal(input As WaveTriggerWaveAndDoubleAlgorithmInput) As AtomUnit
            Return StandardUnits.Second
        End Function

        ''' <summary>Calculates the PulsedWith between a startPulse and a endPulse.</summary>
        Private Shared Function PulsedWith(firstPulse As Pulse, lastPulse As Pulse) As Double
            ' Both ends are measured at the start (Min) of each pulse's ZeroRangeTime.
            Return lastPulse.ZeroRangeTime.Min - firstPulse.ZeroRangeTime.Min
        End Function

        ''' <summary>Calculates the width of the first pulse.</summary>
        Private Shared Function FirstPulseWidth(pulses As IEnumerable(Of Pulse)) As Double
            Dim firstPulse = pulses.First()
            Dim oneSample = firstPulse.SampleInterval * 1
            ' Adding one sample interval makes a single-sample pulse one interval wide instead of
            ' zero.
            Return firstPulse.ZeroRangeTime.Max - firstPulse.ZeroRangeTime.Min + oneSample
        End Function

        ''' <summary>Calculates the overall with of all pulses.</summary>
        Private Shared Function PulsedWidthFromAll(pulses As IEnumerable(Of Pulse)) As Double
            Return PulsedWith(pulses.First(), pulses.Last())
        End Function

        ''' <summary>Calculates the overall with of all pulses except the first and the last pulse.</summary>
        Private Shared Function PulsedWidthWithoutFirstAndLastPulse(pulses As IEnumerable(Of Pulse)) As Double
            ' The pulses are enumerated several times here, so the sequence must give the same
            ' items on each pass. This is only called with more than two pulses, so the defaults
            ' are never returned.
            Dim lastPulse = pulses.ElementAtOrDefault(pulses.Count - 1)
            Return PulsedWith(pulses.ElementAtOrDefault(1), lastPulse)
        End Function

    End Class

End Namespace
