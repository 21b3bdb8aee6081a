' Restricts a measurement item to a time range. Items whose result is not a wave are returned as
' the same instance. For a wave, the item is cloned, and WaveIndexCalculator turns the start and
' end times into sample indices. The samples between those indices are copied into new WaveData,
' which is set on the clone's result.
Imports Obdedex.MeasurementFramework.Measurement
Imports Obdedex.MeasurementFramework.Values

Namespace Obdedex.MeasurementFramework.Formats.Rendering.ROI.RoiValuesCalculator
    Public Class WaveMeasurementItemTimeRangeGate
        Private ReadOnly _input As MeasurementItem

        Public Sub New(input As MeasurementItem)
            If input Is Nothing Then Throw New ArgumentNullException(NameOf(input))
            _input = input
        End Sub

        Public Function GetConstrictedWaveItem(startTime As Double, endTime As Double) As MeasurementItem
            Dim itemOfWave As ValueOfWave = TryCast(_input.Result, ValueOfWave)
            If itemOfWave Is Nothing Then
                Return _input
            End If

            Return GetConstrictedWave(itemOfWave, startTime, endTime)
        End Function

        Private Function GetConstrictedWave(value As ValueOfWave, startTime As Double, endTime As Double) As MeasurementItem
            ' Only the clone has its data replaced; the item passed to the constructor is returned
            ' unchanged only on the non-wave path.
            Dim item = _input.Clone()
            Dim waveIndexCalculator = New WaveIndexCalculator(value.Data)

            Dim startIndex = waveIndexCalculator.CalculateStartIndex(startTime)
            Dim length = GetLength(waveIndexCalculator, endTime, startIndex)

            Dim waveData = GetWaveData(value, startTime, startIndex, length)
            item.Result.SetData(waveData)
            Return item
        End Function

        Private Shared Function GetWaveData(value As ValueOfWave, startTime As Double, startIndex As Long, length As Long) As WaveData
            If length > 0 Then
                Return GetWaveDataFromCopiedArray(value, startTime, startIndex, length)
            End If

            ' A range with no samples still yields a valid wave: an empty array, start time 0 and
            ' the source's sample interval.
            Return New WaveData(New Single() {}, 0, value.Data.SampleInterval)
        End Function

        Private Shared Function GetWaveDataFromCopiedArray(value As ValueOfWave, startTime As Double, startIndex As Long, length As Long) As WaveData
            ' A VB array declared with upper bound length holds length + 1 samples, so both the
            ' start and stop indices are included. With start index 10 and length 4, samples 10 to
            ' 14 are copied.
            Dim waveArray(CInt(length)) As Single
            Array.Copy(value.Data.Wave, startIndex, waveArray, 0, length + 1)
            ' The result starts at the later of the wave's own start and the requested start. A
            ' wave starting at 0.5 cut from 1.0 starts at 1.0, and a wave starting at 2.0 cut from
            ' 1.0 keeps 2.0.
            Dim trueStartTime = If(value.Data.StartTime < startTime, startTime, value.Data.StartTime)
            Return New WaveData(waveArray, trueStartTime, value.Data.SampleInterval)
        End Function

        ''' <summary>
        ''' Berechnet die Abtastungen, die verarbeitet werden sollen.
        ''' </summary>
        ''' <returns>0 wird zurückgeliefert, wenn der Startindex hinter oder
        ''' auf dem Endindex liegt.</returns>
        Private Shared Function GetLength(waveIndexCalculator As WaveIndexCalculator, endTime As Double, startIndex As Long) As Long
            ' With stop index 3 and start index 7 the difference is -4, which is clamped to 0 and
            ' so gives the empty wave.
            Dim length = waveIndexCalculator.CalculateStopIndex(endTime) - startIndex
            length = If(length < 0, 0, length)
            Return length
        End Function

    End Class

End Namespace
