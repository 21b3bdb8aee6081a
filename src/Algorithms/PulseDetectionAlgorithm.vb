' Finds pulses in the trigger wave after cutting that wave to the main signal interval. The input
' number, narrowed to Single, serves as the background threshold for a pulse evaluator, which runs
' with an optional filter width. Results are cached per trigger wave object, so repeated derived
' algorithms over the same input detect only once. Calculation requires the number's unit to match
' the trigger wave's unit. A result equal to PulseData.Empty() counts as invalid.
Imports Obdedex.MeasurementFramework.Algorithms.Management
Imports Obdedex.MeasurementFramework.Units
Imports Obdedex.MeasurementFramework.Values

Namespace Obdedex.MeasurementFramework.Algorithms
    Public Class PulseDetectionAlgorithm
        Inherits PulseDetectionBase
        ''' <summary>
        ''' Keyed by the trigger wave alone, so a later call with the same wave returns the stored
        ''' result even if the threshold or interval differs.
        ''' </summary>
        Protected Cache As AlgorithmCache = New AlgorithmCache()
        Private ReadOnly _filterWidthInMilliSeconds As Double
        Public Sub New()
            ' Double.MinValue keeps GetPulseEvaluator on the unfiltered constructor, which is used
            ' for any width not above zero.
            Me.New(Double.MinValue)
        End Sub
        Public Sub New(ByVal filterWidthInMilliSeconds As Double)
            _filterWidthInMilliSeconds = filterWidthInMilliSeconds
        End Sub
        Protected Overrides Function CalculateInternal(ByVal input As WaveTriggerWaveAndDoubleAlgorithmInput) As ValueOfPulse
            Dim result As ValueBase = Nothing
            Dim backgroundThreshold As Single = CSng(input.Number.Data)
            Dim triggerWave As ValueOfWave = input.TriggerWave
            Dim mainSignalInterval As ValueOfTimeInterval = input.MainSignalInterval
            If (Cache.Contains(triggerWave)) Then
                Cache.TryGetValue(triggerWave, result)
            Else
                result = GetPulseResult(triggerWave, backgroundThreshold, mainSignalInterval)
                ' A wave without data yields Nothing, which is not cached, so detection is retried
                ' on the next call.
                If (result IsNot Nothing) Then
                    Cache.Add(triggerWave, result)
                End If
            End If
            ' The cache stores ValueBase, so the stored value is cast back to ValueOfPulse.
            Return DirectCast(result, ValueOfPulse)
        End Function
        Private Function GetPulseResult(ByVal triggerWave As ValueOfWave, ByVal backgroundThreshold As Single, ByVal mainSignalInterval As ValueOfTimeInterval) As ValueOfPulse
            Dim result As ValueOfPulse = Nothing
            If (triggerWave.Data IsNot Nothing) Then
                Dim cuttedWave As Single() = CutWave(triggerWave, mainSignalInterval)
                ' The pulses' ranges index the cut array, not the full trigger wave.
                Dim evaluatedPulses As PulseData = GetPulseEvaluator(cuttedWave, triggerWave.Data.SampleInterval).Evaluate(backgroundThreshold)
                result = New ValueOfPulse(evaluatedPulses, triggerWave.Unit)
            End If
            Return result
        End Function
        Private Function GetPulseEvaluator(ByVal wave As Single(), ByVal sampleInterval As Double) As PulseEvaluator
            Dim evaluator As PulseEvaluator
            If (_filterWidthInMilliSeconds > 0) Then
                evaluator = New PulseEvaluator(wave, sampleInterval, _filterWidthInMilliSeconds)
            Else
                evaluator = New PulseEvaluator(wave, sampleInterval)
            End If
            Return evaluator
        End Function
        Private Function CutWave(ByVal wave As ValueOfWave, ByVal mainSignalInterval As ValueOfTimeInterval) As Single()
            Dim result As Single()
            Dim sampleInterval As Double = wave.Data.SampleInterval
            ' For example, a 0.001 s sample interval, a wave starting at 0 and an interval from
            ' 0.2 to 0.5 s give indices 200 and 500, so 301 samples are taken inclusively.
            Dim startIndex As Integer = CInt((mainSignalInterval.Data.StartTimeInSeconds / sampleInterval) - (wave.Data.StartTime / sampleInterval))
            Dim stopIndex As Integer = CInt((mainSignalInterval.Data.StopTimeInSeconds / sampleInterval) - (wave.Data.StartTime / sampleInterval))
            If (startIndex < 0) Then
                startIndex = 0
            End If
            ' When the interval covers the whole wave exactly, the wave's own array is used
            ' instead of a new one.
            If ((startIndex = 0) AndAlso (stopIndex = wave.Data.Wave.Count() - 1)) Then
                result = wave.Data.Wave
            Else
                ' Take returns fewer samples when stopIndex runs past the end of the wave.
                result = wave.Data.Wave.Skip(startIndex).Take(stopIndex - startIndex + 1).ToArray()
            End If
            Return result
        End Function
        Protected Overrides Function CanCalculateInternal(ByVal input As WaveTriggerWaveAndDoubleAlgorithmInput) As Boolean
            Dim result As Boolean
            Dim numberUnit As AtomUnit = input.Number.Unit
            ' The number is a threshold applied to trigger wave samples, so its unit must equal
            ' the trigger wave's unit.
            If ((numberUnit Is Nothing) OrElse (input.Wave.Unit Is Nothing)) Then
                result = False
            Else
                result = numberUnit.Equals(input.TriggerWave.Unit)
            End If
            Return result
        End Function
        Protected Overrides Function GetResultUnitInternal(ByVal input As WaveTriggerWaveAndDoubleAlgorithmInput) As AtomUnit
            ' The pulses and their threshold are read from the trigger wave, so its unit is reported.
            Return input.TriggerWave.Unit
        End Function
        Protected Overrides Function IsValidResultInternal(ByVal value As ValueOfPulse) As Boolean
            ' Nothing, or data equal to the empty pulse data, marks the detection as invalid.
            Return ((value IsNot Nothing) AndAlso Not value.Data.Equals(PulseData.Empty()))
        End Function
    End Class
End Namespace
