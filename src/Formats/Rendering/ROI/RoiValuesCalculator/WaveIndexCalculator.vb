Imports Obdedex.MeasurementFramework.Values

Namespace Obdedex.MeasurementFramework.Formats.Rendering.ROI.RoiValuesCalculator

    ''' <summary>
    ''' Maps times to sample indices of a wave. Sample i lies at StartTime + i * SampleInterval.
    ''' Both indices are inclusive and clamped to 0..Count-1, so callers can copy
    ''' stop - start + 1 samples without further bounds tests.
    ''' </summary>
    Public Class WaveIndexCalculator

        ''' <summary>
        ''' A computed index this close to a whole number counts as that sample, so that a time on a
        ''' sample (e.g. 0.3 s at 0.1 s, computed as 2.9999999999999996) is not moved to a neighbour.
        ''' </summary>
        Private Const IndexTolerance As Double = 0.000000001

        Private ReadOnly _wave As WaveData

        ''' <summary>
        ''' Creates a calculator for the given wave.
        ''' </summary>
        ''' <param name="wave">The wave whose indices are calculated.</param>
        Public Sub New(wave As WaveData)
            Me._wave = wave
        End Sub

        ''' <summary>
        ''' The first sample at or after the given time, clamped to the wave.
        ''' </summary>
        ''' <param name="time">The start time in seconds.</param>
        ''' <returns>A sample index from 0 to Count-1 (0 for an empty wave).</returns>
        Public Function CalculateStartIndex(time As Double) As Integer
            Return Me.ClampToWave(Math.Ceiling(Me.GetExactIndex(time)))
        End Function

        ''' <summary>
        ''' The last sample at or before the given time, clamped to the wave.
        ''' </summary>
        ''' <param name="time">The stop time in seconds.</param>
        ''' <returns>A sample index from 0 to Count-1 (0 for an empty wave).</returns>
        Public Function CalculateStopIndex(time As Double) As Integer
            Return Me.ClampToWave(Math.Floor(Me.GetExactIndex(time)))
        End Function

        ''' <summary>
        ''' The fractional sample position of the time, e.g. 0.25 s at start 0 and 0.1 s gives 2.5.
        ''' </summary>
        Private Function GetExactIndex(time As Double) As Double
            Dim exact As Double = (time - Me._wave.StartTime) / Me._wave.SampleInterval
            Dim nearest As Double = Math.Round(exact)
            If Math.Abs(exact - nearest) < IndexTolerance Then Return nearest
            Return exact
        End Function

        Private Function ClampToWave(index As Double) As Integer
            Dim lastIndex As Integer = Me._wave.Wave.Count - 1
            If index > lastIndex Then index = lastIndex
            If index < 0 Then index = 0
            Return CInt(index)
        End Function

    End Class

End Namespace
