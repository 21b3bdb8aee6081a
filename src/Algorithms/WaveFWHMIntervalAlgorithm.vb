' Measures the full width at half maximum of a wave as a time interval in seconds. The peak comes
' from the supplied WaveMaxValueAlgorithm and is smoothed with a 1-2-3-2-1 weighted average around
' the first sample equal to it. Half of that smoothed value is the threshold. The interval runs
' from the first to the last sample at or above the threshold, converted to time via the sample
' interval and start time, and results are cached per wave.
Imports Obdedex.MeasurementFramework.Values

Namespace Obdedex.MeasurementFramework.Algorithms
''' <summary>
''' Algorithm for FWHM interval calculation.
''' </summary>
Public Class WaveFWHMIntervalAlgorithm
    Inherits IntervalAlgorithm


    Private ReadOnly _waveMaxAlgorithm As WaveMaxValueAlgorithm
    Private ReadOnly _unit As Units.AtomUnit = Units.StandardUnits.Second
    ''' <summary>
    ''' Keyed by wave only; every computed result, including NaN intervals, is stored.
    ''' </summary>
    Private ReadOnly _cache As New Management.AlgorithmCache

    Public Sub New(waveMaxAlgorithm As WaveMaxValueAlgorithm)
        _waveMaxAlgorithm = waveMaxAlgorithm
    End Sub

    Protected Overrides Function CalculateInternal(ByVal input As Management.WaveAlgorithmInput) As ValueOfTimeInterval
        Dim result As ValueBase = Nothing
        If (Not _cache.TryGetValue(input.Wave, result)) Then
            result = CalculateFWHMInterval(input)
            _cache.Add(input.Wave, result)
        End If
        Return CType(result, ValueOfTimeInterval)
    End Function

    Private Function CalculateFWHMInterval(ByVal input As Management.WaveAlgorithmInput) As ValueOfTimeInterval
        Dim value = New ValueOfTimeInterval(input.Wave.SignificantDigits, Me._unit)
        Dim smoothedMaxValue = GetSmoothedMax(input)
        Dim minValue As Double = input.Wave.Data.MinValue
        ' A peak equal to the minimum means a flat wave with no width to measure, so the result is
        ' a NaN interval.
        If (smoothedMaxValue <> minValue) Then
            Dim data = CalculateFWHM(input, smoothedMaxValue)
            value.SetData(data)
        Else
            value.SetData(New TimeIntervalData(Double.NaN, Double.NaN))
        End If
        Return value
    End Function

    Protected Function GetSmoothedMax(ByVal input As Management.WaveAlgorithmInput) As Double
        Dim maximum As Double = Me._waveMaxAlgorithm.Calculate(input).Data
        Dim dataSamples = input.Wave.Data.Wave
        ' The maximum is searched as a Single to match the sample type, and the first exact match
        ' is used.
        Dim index = Array.IndexOf(dataSamples, CSng(maximum))
        If index = -1 Then Return Double.NaN
        ' Is there frame for smoothing?
        If (index + 2 > dataSamples.Length - 1 OrElse index - 2 < 0) Then Return maximum
        'get weighted average with weight 1-2-3-2-1
        Return GetWeightedAverage(dataSamples, index, 2)
    End Function

    Private Shared Function GetWeightedAverage(samples() As Single, maxIndex As Integer, halfFrame As Integer) As Double
        Dim value As Double
        ' For halfFrame 2 this is 9, the sum of the weights 1+2+3+2+1. Example: samples 0, 4, 10,
        ' 4, 0 around the peak give (0+8+30+8+0)/9 ≈ 5.11.
        Dim denominator As Integer = halfFrame * 5 - 1
        For i = halfFrame * -1 To halfFrame
            value += ((samples(maxIndex + i) * (halfFrame + 1 - Math.Abs(i))) / denominator)
        Next
        Return value
    End Function

    Private Function CalculateFWHM(input As Management.WaveAlgorithmInput, maximumValue As Double) As TimeIntervalData
        ' Half of the smoothed peak is taken relative to zero, not relative to the wave's minimum.
        Dim halfMaximum As Double = maximumValue / 2

        Dim waveData = input.Wave.Data

        ' The outermost samples at or above the threshold bound the interval, so any dips below it
        ' in between are ignored.
        Dim fwhmStartIndex = GetFWHMStartIndex(halfMaximum, waveData)
        Dim fwhmStopIndex = GetFWHMStopIndex(halfMaximum, waveData)

        Dim sampleInterval As Double = waveData.SampleInterval
        Dim startTime As Double = waveData.StartTime

        ' Example: indexes 10 and 30, with a sample interval of 0.001 s and start time 0, give
        ' 0.010 s to 0.030 s.
        Return New TimeIntervalData(fwhmStartIndex * sampleInterval + startTime, fwhmStopIndex * sampleInterval + startTime)
    End Function

    Private Shared Function GetFWHMStartIndex(halfMaximum As Double, waveData As WaveData) As Integer
        For i = 0 To waveData.Wave.Count - 1
            If (waveData.Wave(i) >= halfMaximum) Then
                Return i
            End If
        Next
    End Function

    Private Shared Function GetFWHMStopIndex(halfMaximum As Double, waveData As WaveData) As Integer
        For i = waveData.Wave.Count - 1 To 0 Step -1
            If (waveData.Wave(i) >= halfMaximum) Then
                Return i
            End If
        Next
    End Function

    Protected Overrides Function CanCalculateInternal(ByVal input As Management.WaveAlgorithmInput) As Boolean
        ' Needs more than two samples as well as a computable maximum.
        Return _waveMaxAlgorithm.CanCalculate(input) AndAlso input.Wave.Data.Wave.Count > 2
    End Function

    Protected Overrides Function GetResultUnitInternal(ByVal input As Management.WaveAlgorithmInput) As Units.AtomUnit
        Return Me._unit
    End Function

    Protected Overrides Function IsValidResultInternal(ByVal value As ValueOfTimeInterval) As Boolean
        ' NaN times compare false, so flat-wave results are invalid. A single sample at or above
        ' half maximum gives equal start and stop times and fails too.
        Return ((value IsNot Nothing) AndAlso (value.Data.StopTimeInSeconds > value.Data.StartTimeInSeconds))
    End Function
End Class
End Namespace
