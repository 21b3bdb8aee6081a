' Smooths a wave with a moving average whose window is given in milliseconds and converted to a
' sample count on each call.
Namespace Obdedex.MeasurementFramework.Algorithms
Public Class PulseWaveFilter
    Private ReadOnly _filterWidthInMilliSeconds As Double

    Friend ReadOnly Property FilterWidthInIndexCount(sampleIntervalInSeconds As Double) As Integer
        Get
            ' For example, 19 ms at a 1 ms interval gives 19 samples.
            Return CInt(_filterWidthInMilliSeconds / (sampleIntervalInSeconds * 1000))
        End Get
    End Property

    Public Sub New(filterWidthInMilliSeconds As Double)
        _filterWidthInMilliSeconds = filterWidthInMilliSeconds
    End Sub

    Friend Function FilterWave(ByVal wave As Single(), ByVal sampleIntervalInSeconds As Double) As Single()
        Dim dataNew(wave.Count - 1) As Single
        ' CInt rounds halves to even, so 19 / 2 = 9.5 becomes 10.
        Dim halfFilterWidthInIndexCount = CInt(FilterWidthInIndexCount(sampleIntervalInSeconds) / 2.0)

        ' The input array itself is returned unfiltered when the window is zero or does not fit
        ' inside the wave.
        If wave.Count <= halfFilterWidthInIndexCount * 2 OrElse halfFilterWidthInIndexCount <= 0 Then
            Return wave
        End If

        InitWithNaN(dataNew, halfFilterWidthInIndexCount)

        For i = 0 To wave.Count - 1
            dataNew(i) = GetAverage(i, wave, halfFilterWidthInIndexCount)
        Next

        Return dataNew
    End Function


    Private Shared Function GetAverage(currentIndex As Integer,
                                       wave As Single(),
                                       halfFilterWidthInIndexCount As Integer) As Single
        Dim sum As Single = 0
        Dim startIndex = Math.Max(0, currentIndex - halfFilterWidthInIndexCount)
        ' The window covers 2 * half samples, from i - half to i + half - 1, clipped at the array
        ' ends. The divisor is the actual count, so with half 10 at i = 3 the window is 0..12, 13
        ' samples.
        Dim endIndex = Math.Min(wave.Count - 1, currentIndex + halfFilterWidthInIndexCount - 1)

        For i = startIndex To endIndex
            sum += wave(i)
        Next

        sum = sum / (endIndex - startIndex + 1)

        Return sum
    End Function

    Private Shared Sub InitWithNaN(newWave As Single(), halfFilterWidthInIndexCount As Integer)
        For i = 0 To Math.Min(halfFilterWidthInIndexCount - 1, newWave.Count - 1)
            newWave(i) = Single.NaN
        Next

        Dim secondRange = Math.Max(0, newWave.Count - 1 - (halfFilterWidthInIndexCount - 1))
        For i = secondRange To newWave.Count - 1
            newWave(i) = Single.NaN
        Next
    End Sub
End Class
End Namespace
