Imports System
Imports Obdedex.MeasurementFramework
Imports Obdedex.MeasurementFramework.Formats.Rendering.ROI
Imports Obdedex.MeasurementFramework.Measurement
Imports Obdedex.MeasurementFramework.Values

Namespace Obdedex.MeasurementFramework


''' <summary>
''' The WaveCutter cuts waves <see cref="ValueBase"/> out of a <see cref="MeasurementItem"/>.
''' </summary>
Public Class WaveCutter

    ''' <summary>
    ''' Cut the measurement value of the measurement item in the given range.
    ''' </summary>
    ''' <param name="item">Measurement-item, which value should be cut.</param>
    ''' <param name="startTimeInSeconds">Time to define the starting point of the cut.</param>
    ''' <param name="endTimeInSeconds">Time to define the ending point of the cut.</param>
    ''' <returns>Returns a new measurement-item containing the cut value.</returns>
    Public Shared Function Cut(item As MeasurementItem, startTimeInSeconds As Double, endTimeInSeconds As Double) As MeasurementItem
        ' The new item keeps the triple and the source item is not changed. If Result is not a
        ' ValueOfWave, the returned item has no Result.
        Dim newItem As New MeasurementItem(item.IdentifierTriple)
        Dim waveValue As ValueOfWave = TryCast(item.Result, ValueOfWave)

        If waveValue IsNot Nothing Then
            Dim newWaveValues As Single() = CutWaveValues(waveValue, startTimeInSeconds, endTimeInSeconds)
            Dim resultValueOfWave As ValueOfWave = GetResultValueOfWave(waveValue, startTimeInSeconds, newWaveValues)

            newItem.Result = resultValueOfWave
        End If

        Return newItem
    End Function

#Region "Private Methods"

    ''' <summary>
    ''' Cuts the wave value of the given measurement-value data for the time-range.
    ''' </summary>
    ''' <param name="waveValue">Wave-data.</param>
    ''' <param name="startTimeInSeconds">Start time of the range in seconds.</param>
    ''' <param name="endTimeInSeconds">End time of the range in seconds.</param>
    ''' <returns>Return array of single values.</returns>
    Private Shared Function CutWaveValues(waveValue As ValueOfWave, startTimeInSeconds As Double, endTimeInSeconds As Double) As Single()

        Dim calculator As New RoiValuesCalculator.WaveIndexCalculator(waveValue.Data)
        Dim startIndex As Integer = calculator.CalculateStartIndex(startTimeInSeconds)
        Dim stopIndex As Integer = calculator.CalculateStopIndex(endTimeInSeconds)

        ' The array below has upper bound countNewItems, so it holds stopIndex - startIndex + 1
        ' samples. For example, indices 10 to 14 give 5 samples.
        Dim countNewItems As Integer = stopIndex - startIndex

        If countNewItems = 0 Then
            ' Equal indices give an upper bound of -1, which means an empty array and a copy of
            ' zero samples rather than one.
            countNewItems = -1
        End If

        Dim waveItems(countNewItems) As Single
        Array.Copy(waveValue.Data.Wave, startIndex, waveItems, 0, countNewItems + 1)

        Return waveItems
    End Function

    ''' <summary>
    ''' Gets the cut <see cref="ValueOfWave"/>.
    ''' </summary>
    ''' <param name="waveValue">The origin <see cref="ValueOfWave"/></param>
    ''' <param name="startTimeInSeconds">The start time of the wave in seconds.</param>
    ''' <param name="waveItems">The new items</param>
    ''' <returns>New result <see cref="ValueOfWave"/></returns>
    Private Shared Function GetResultValueOfWave(waveValue As ValueOfWave, startTimeInSeconds As Double, waveItems As Single()) As ValueOfWave
        ' Cloning keeps every other setting of the source value; only its data is replaced.
        Dim resultValueOfWave As ValueOfWave = DirectCast(waveValue.Clone(), ValueOfWave)
        ' The cut wave starts at the requested time, not at the time of the sample at startIndex.
        ' The sample interval is kept from the source.
        Dim waveData As New WaveData(waveItems, startTimeInSeconds, waveValue.Data.SampleInterval)

        resultValueOfWave.SetData(waveData)
        Return resultValueOfWave
    End Function

#End Region
End Class
End Namespace
