' Gives pulse frequency as the reciprocal of the average period duration from the wrapped period
' algorithm, sharing its pulse detection. The result is in hertz, and it stays NaN when the period
' algorithm cannot calculate.
Imports Obdedex.MeasurementFramework.Algorithms.Management
Imports Obdedex.MeasurementFramework.Units
Imports Obdedex.MeasurementFramework.Values

Namespace Obdedex.MeasurementFramework.Algorithms
Public Class PulseFrequencyAlgorithm
    Inherits PulseDerivedResultAlgorithmOfValueOfDoubleWithPositivResultWithoutZero

    Private ReadOnly _pulseAveragePeriodDuration As PulsePeriodDurationAlgorithm

    Public Sub New(pulseAveragePeriodDuration As PulsePeriodDurationAlgorithm)
        MyBase.New(pulseAveragePeriodDuration.PulseDetection)
        _pulseAveragePeriodDuration = pulseAveragePeriodDuration
    End Sub

    Protected Overrides Function CalculateInternal(input As WaveTriggerWaveAndDoubleAlgorithmInput) _
        As ValueOfDouble
        ' Starts as NaN and is overwritten only when a period is available.
        Dim result = New ValueOfDouble(Double.NaN, input.Number.SignificantDigits, GetResultUnit(input))

        If _pulseAveragePeriodDuration.CanCalculate(input) Then
            Dim pulsePeriodDuration = _pulseAveragePeriodDuration.Calculate(input).Data
            ' For example, a period of 0.02 gives 50.
            Dim frequency = 1 / pulsePeriodDuration
            result.SetData(frequency)
        End If

        Return result
    End Function

    Protected Overrides Function GetResultUnitInternal(input As WaveTriggerWaveAndDoubleAlgorithmInput) As AtomUnit
        Return StandardUnits.Hertz
    End Function
End Class
End Namespace
