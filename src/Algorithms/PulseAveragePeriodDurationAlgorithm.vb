' Derives two results from pulse detection. The duty cycle combines two other algorithms, a pulse
' average width and a pulse period duration, and divides the first result by the second. The
' dynamic threshold reports the threshold that the detection itself produced. Both take their
' input unchanged and pass it to the algorithms they wrap.
Imports Obdedex.MeasurementFramework.Algorithms.Management
Imports Obdedex.MeasurementFramework.Units
Imports Obdedex.MeasurementFramework.Values

Namespace Obdedex.MeasurementFramework.Algorithms
    Public Class PulseDutyCycleAlgorithm
        Inherits PulseDerivedResultAlgorithmOfValueOfDoubleWithPositivResultWithoutZero
        Private ReadOnly _pulseAverageWidth As PulseAverageWidthAlgorithm
        Private ReadOnly _pulseAveragePeriodDuration As PulsePeriodDurationAlgorithm
        Public Sub New(ByVal averageWidth As PulseAverageWidthAlgorithm, ByVal averagePeriodDuration As PulsePeriodDurationAlgorithm)
            ' The base class receives the width algorithm's detection, so the inherited
            ' CanCalculate and PulseDetection refer to that detector.
            MyBase.New(averageWidth.PulseDetection)
            _pulseAverageWidth = averageWidth
            _pulseAveragePeriodDuration = averagePeriodDuration
        End Sub
        Protected Overrides Function CalculateInternal(ByVal input As WaveTriggerWaveAndDoubleAlgorithmInput) As ValueOfDouble
            ' Starts as NaN and is only filled in when both parts are calculable and positive. For
            ' example, width 2 ms and period 8 ms give 0.25. The unit is empty because the ratio
            ' is dimensionless.
            Dim dutyCycle As New ValueOfDouble(Double.NaN, input.Number.SignificantDigits, GetResultUnit(input))
            If (_pulseAverageWidth.CanCalculate(input) AndAlso _pulseAveragePeriodDuration.CanCalculate(input)) Then
                Dim averageWidth As Double = _pulseAverageWidth.Calculate(input).Data
                Dim averageDuration As Double = _pulseAveragePeriodDuration.Calculate(input).Data
                If ((averageWidth > 0) _
                    AndAlso (averageDuration > 0)) Then
                    Dim duty As Double = (averageWidth / averageDuration)
                    dutyCycle.SetData(duty)
                End If
            End If
            Return dutyCycle
        End Function
        Protected Overrides Function GetResultUnitInternal(ByVal input As WaveTriggerWaveAndDoubleAlgorithmInput) As AtomUnit
            Return StandardUnits.Empty
        End Function
    End Class

    ''' <summary>
    ''' Exposes the detection's PulseThreshold as a number in the measured wave's unit, taking its
    ''' significant digits from that wave.
    ''' </summary>
    Public Class PulseDynamicThresholdAlgorithm
        Inherits PulseDerivedResultAlgorithm(Of ValueOfDouble)
        Public Sub New(ByVal pulseDetection As Algorithm(Of WaveTriggerWaveAndDoubleAlgorithmInput, ValueOfPulse))
            MyBase.New(pulseDetection)
        End Sub
        Protected Overrides Function CalculateInternal(ByVal input As WaveTriggerWaveAndDoubleAlgorithmInput) As ValueOfDouble
            Dim pulseValue As ValueOfPulse = PulseDetection.Calculate(input)
            Return New ValueOfDouble(CDbl(pulseValue.Data.PulseThreshold), input.Wave.SignificantDigits, GetResultUnitInternal(input))
        End Function
        Protected Overrides Function GetResultUnitInternal(ByVal input As WaveTriggerWaveAndDoubleAlgorithmInput) As AtomUnit
            Return input.Wave.Unit
        End Function
    End Class
End Namespace
