' Computes the average integral per pulse of a wave. It runs the pulse detection and, if the
' result is valid, sums the samples inside each pulse's zero range and the samples in the gaps
' between consecutive pulses. Each sum is scaled by the sample interval and averaged over its
' count. The result unit is looked up from the wave's unit in a translation dictionary given at
' construction.
Imports Obdedex.MeasurementFramework.Algorithms.Management
Imports Obdedex.MeasurementFramework.Common
Imports Obdedex.MeasurementFramework.Units
Imports Obdedex.MeasurementFramework.Values

Namespace Obdedex.MeasurementFramework.Algorithms
Public Class PulseAverageIntegralAlgorithm
    Inherits PulseDerivedResultAlgorithmOfValueOfDoubleWithPositivResultWithoutZero

    ''' <summary>
    ''' Read-only view over the dictionary passed to the constructor, keyed by wave unit and giving
    ''' the result unit.
    ''' </summary>
    Private ReadOnly _unitTranslator As ReadOnlyDictionary(Of AtomUnit, AtomUnit)

    Public Sub New(pulseDetection As PulseDetectionBase, unitTranslator As IDictionary(Of AtomUnit, AtomUnit))
        MyBase.New(pulseDetection)
        If unitTranslator Is Nothing Then
            Throw New ArgumentNullException(NameOf(unitTranslator))
        End If
        _unitTranslator = New ReadOnlyDictionary(Of AtomUnit, AtomUnit)(unitTranslator)
    End Sub

    Protected Overrides Function CalculateInternal(input As WaveTriggerWaveAndDoubleAlgorithmInput) As ValueOfDouble
        Dim pulseResult = PulseDetection.Calculate(input)

        If Not PulseDetection.IsValidResult(pulseResult) Then
            ' Even on an invalid detection the unit is still resolved, so a wave unit that is
            ' missing from the dictionary throws here too.
            Return New ValueOfDouble(Double.NaN, 1, GetResultUnit(input))
        End If

        Dim pulseAverageIntegral = GetAverageIntegralPerPulse(pulseResult.Data.Pulses, input.Wave, input.MainSignalInterval)

        Return New ValueOfDouble(pulseAverageIntegral, input.Number.SignificantDigits, GetResultUnit(input))
    End Function

    Friend Shared Function GetAverageIntegralPerPulse(pulses As IEnumerable(Of Pulse), wave As ValueOfWave, mainSignalInterval As ValueOfTimeInterval) As Double
        ' Pulse ranges are indices inside the main signal interval; the offset shifts them into
        ' the full wave array.
        Dim offset As Integer = GetIntervalStartIndex(wave, mainSignalInterval)
        Dim sum As Double = 0D
        For Each pulse As Pulse In pulses
            For i = pulse.ZeroRange.Min + offset To pulse.ZeroRange.Max + offset
                Dim value = wave.Data.Wave(i)
                If ValueIsValid(value) Then sum += value
            Next
        Next
        ' Rectangle-rule integral per pulse. For example, two pulses with a sample sum of 10 at an
        ' interval of 0.001 give 10 * 0.001 / 2 = 0.005. With no pulses this is 0 / 0, which is
        ' NaN.
        Dim withinPulsesSumIntegral = sum * wave.Data.SampleInterval / pulses.Count

        Dim sumBetween As Double = 0D
        If pulses.Count > 1 Then
            ' Each gap runs from one sample after pulse i ends to one sample before pulse i+1
            ' starts.
            For i = 0 To pulses.Count - 2
                Dim start = pulses(i).ZeroRange.Max + 1 + offset
                For j = start To pulses(i + 1).ZeroRange.Min - 1 + offset
                    Dim value = wave.Data.Wave(j)
                    If ValueIsValid(value) Then sumBetween += value
                Next
            Next
            ' Averaged over the number of gaps. Three pulses have two gaps.
            Dim betweenPulsesSumIntegral = sumBetween * wave.Data.SampleInterval / (pulses.Count - 1)

            ' The mean pulse integral plus the mean gap integral.
            Return withinPulsesSumIntegral + betweenPulsesSumIntegral
        Else
            Return withinPulsesSumIntegral + 0D
        End If
    End Function

    Private Shared Function ValueIsValid(value As Single) As Boolean
        ' NaN samples are skipped, so they add nothing instead of turning the whole sum into NaN.
        Return Not Single.IsNaN(value)
    End Function

    Protected Overrides Function GetResultUnitInternal(input As WaveTriggerWaveAndDoubleAlgorithmInput) As AtomUnit
        Try
            Return _unitTranslator(input.Wave.Unit)
        Catch ex As KeyNotFoundException
            ' The exception is rethrown with the unit's name and symbol, keeping the original as
            ' the inner exception.
            Throw New KeyNotFoundException(
                $"The unit {input.Wave.Unit.Name} ({input.Wave.Unit.Symbol}) was not found in the unit translation dictionary.",
                ex)
        End Try
    End Function
End Class
End Namespace
