' Reduces the pulses found by a pulse detector to a single averaged figure. Two classes compute
' this figure from the measured wave: the mean of the per-pulse maxima and the mean sample value
' inside the pulses' threshold ranges. A third averages pulse durations through the width/duration
' base. Each class runs detection on the same input and maps pulse ranges from the cut trigger
' wave onto the measured wave using the main signal interval's start index. When the detection
' result is invalid, the result is NaN with one significant digit.
Imports Obdedex.MeasurementFramework.Algorithms.Management
Imports Obdedex.MeasurementFramework.Units
Imports Obdedex.MeasurementFramework.Values

Namespace Obdedex.MeasurementFramework.Algorithms
    ''' <summary>
    ''' Averages the highest sample of each detected pulse, reported in the measured wave's unit.
    ''' </summary>
    Public Class PulseAverageMaxValueAlgorithm
        Inherits PulseDerivedResultAlgorithmOfValueOfDoubleWithPositivResultWithoutZero
        Public Sub New(ByVal pulseDetection As PulseDetectionBase)
            MyBase.New(pulseDetection)
        End Sub
        Protected Overrides Function CalculateInternal(ByVal input As WaveTriggerWaveAndDoubleAlgorithmInput) As ValueOfDouble
            Dim result As ValueOfDouble
            Dim valueOfPulses As ValueOfPulse = PulseDetection.Calculate(input)
            If (PulseDetection.IsValidResult(valueOfPulses)) Then
                Dim averageMaximum As Double = GetAverageMaximum(input, valueOfPulses.Data.Pulses)
                result = New ValueOfDouble(averageMaximum, input.Number.SignificantDigits, GetResultUnit(input))
            Else
                result = New ValueOfDouble(Double.NaN, 1, GetResultUnit(input))
            End If
            Return result
        End Function
        ''' <summary>
        ''' Pulses whose maximum is not above zero are left out of both the sum and the count. For
        ''' example, maxima 2, -1 and 4 give (2 + 4) / 2 = 3. If every pulse is left out, the result
        ''' is 0 / 0, which is NaN in Double arithmetic.
        ''' </summary>
        Friend Shared Function GetAverageMaximum(ByVal input As WaveTriggerWaveAndDoubleAlgorithmInput, ByVal pulses As IEnumerable(Of Pulse)) As Double
            Dim result As Double = Double.NaN
            If ((pulses IsNot Nothing) _
                AndAlso (pulses.Count <> 0)) Then
                Dim sum As Double = 0
                Dim countOfPulses As Integer = 0
                For Each currentPulse In pulses
                    Dim maximum As Double = GetMaximum(currentPulse, input)
                    If (maximum > 0) Then
                        sum += maximum
                        countOfPulses += 1
                    End If
                Next
                result = sum / countOfPulses
            End If
            Return result
        End Function
        Private Shared Function GetMaximum(ByVal pulse As Pulse, ByVal input As WaveTriggerWaveAndDoubleAlgorithmInput) As Double
            Dim maximum As Double
            ' Uses Is (reference identity) to check whether the trigger wave is the same object as
            ' the measured wave. In that case the maximum stored on the pulse is reused when it is
            ' flagged valid; otherwise the measured wave is scanned.
            If (input.TriggerWave Is input.Wave AndAlso pulse.MaxValueInZeroToZeroRangeIsValid) Then
                maximum = pulse.MaxValueInZeroToZeroRange
            Else
                ' Pulse ranges index the trigger wave cut to the main signal interval, so the
                ' interval's start index shifts them onto the full measured wave.
                maximum = GetMaximumForPulse(input.Wave.Data.Wave, pulse, GetIntervalStartIndex(input.Wave, input.MainSignalInterval))
            End If
            Return maximum
        End Function
        ''' <summary>
        ''' Scans the zero range inclusively at both ends. For example, ZeroRange 10..12 with offset
        ''' 100 reads samples 110, 111 and 112. If the range is empty, Single.MinValue is returned.
        ''' </summary>
        Protected Shared Function GetMaximumForPulse(ByVal wave As Single(), ByVal pulse As Pulse, ByVal offset As Integer) As Single
            Dim maximum As Single = Single.MinValue
            For i As Integer = pulse.ZeroRange.Min + offset To pulse.ZeroRange.Max + offset
                If (wave(i) > maximum) Then
                    maximum = wave(i)
                End If
            Next
            Return maximum
        End Function
        Protected Overrides Function GetResultUnitInternal(ByVal input As WaveTriggerWaveAndDoubleAlgorithmInput) As AtomUnit
            Return input.Wave.Unit
        End Function
    End Class
    ''' <summary>
    ''' Averages every sample inside the pulses' threshold ranges, so longer pulses weigh more. A
    ''' 3-sample pulse summing 6 and a 1-sample pulse of 10 give 16 / 4 = 4, not (2 + 10) / 2 = 6.
    ''' </summary>
    Public Class PulseAverageValueAlgorithm
        Inherits PulseDerivedResultAlgorithmOfValueOfDoubleWithPositivResultWithoutZero
        Public Sub New(ByVal pulseDetection As PulseDetectionBase)
            MyBase.New(pulseDetection)
        End Sub
        Protected Overrides Function CalculateInternal(ByVal input As WaveTriggerWaveAndDoubleAlgorithmInput) As ValueOfDouble
            Dim result As ValueOfDouble
            Dim valueOfPulses As ValueOfPulse = PulseDetection.Calculate(input)
            If (PulseDetection.IsValidResult(valueOfPulses)) Then
                Dim average As Double = GetAverage(valueOfPulses.Data.Pulses, input.Wave, input.MainSignalInterval)
                ' The significant digits come from the pulse result here, while the maximum-value
                ' class takes them from the input number.
                result = New ValueOfDouble(average, valueOfPulses.SignificantDigits, GetResultUnit(input))
            Else
                result = New ValueOfDouble(Double.NaN, 1, GetResultUnit(input))
            End If
            Return result
        End Function
        Friend Shared Function GetAverage(ByVal pulses As IEnumerable(Of Pulse), ByVal wave As ValueOfWave, ByVal mainSignalInterval As ValueOfTimeInterval) As Double
            Dim average As Double = Double.NaN
            ' If any check fails, the result stays NaN.
            If ((pulses IsNot Nothing) _
                AndAlso (pulses.Count <> 0) _
                AndAlso (wave IsNot Nothing) _
                AndAlso (wave.Data IsNot Nothing)) Then
                Dim sum As Double = 0
                Dim countOfPoints As Integer = 0
                Dim offset As Integer = GetIntervalStartIndex(wave, mainSignalInterval)
                For Each currentPulse In pulses
                    For i = currentPulse.ThresholdRange.Min + offset To currentPulse.ThresholdRange.Max + offset
                        sum += wave.Data.Wave(i)
                        countOfPoints += 1
                    Next
                Next
                average = sum / countOfPoints
            End If
            Return average
        End Function
        Protected Overrides Function GetResultUnitInternal(ByVal input As WaveTriggerWaveAndDoubleAlgorithmInput) As AtomUnit
            Return input.Wave.Unit
        End Function
    End Class
    ''' <summary>
    ''' Applies the base's averaging to each pulse's duration time range, adding one sample interval
    ''' to each pulse's length.
    ''' </summary>
    Public Class PulseAverageDurationAlgorithm
        Inherits PulseAverageWidthDurationAlgorithmBase
        Public Sub New(ByVal pulseDetection As PulseDetectionBase)
            MyBase.New(pulseDetection)
        End Sub
        Protected Overrides Function GetParameter(ByVal pulse As Pulse) As Range(Of Double)
            Return pulse.DurationRangeTime
        End Function
        Protected Overrides Function GetShiftCount() As Integer
            Return 1
        End Function
    End Class
End Namespace
