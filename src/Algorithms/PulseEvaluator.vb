' Finds pulses in a sampled wave held by the instance. Evaluate chooses a threshold, either the
' static one if it is positive or 5% of the wave mean. EvaluatePulses then smooths the wave, finds
' runs above the threshold in the smoothed wave, and widens each run on the raw wave out to its
' zero crossings. It drops runs shorter than 4 ms and builds each Pulse from its full, threshold
' and half-maximum index ranges. Only the threshold run detection uses the filtered wave; every
' later search reads the raw wave.
Imports Obdedex.MeasurementFramework.Values

Namespace Obdedex.MeasurementFramework.Algorithms
Public Class PulseEvaluator

    ''' <summary>
    ''' A positive static threshold is used unchanged.
    ''' </summary>
    Private Const StaticBackgroundThresholdFactor = 1.0!
    ''' <summary>
    ''' The dynamic threshold is 5% of the wave mean.
    ''' </summary>
    Private Const DynamicBackgroundThresholdFactor = 0.05!
    Private Const MinimumPulseWidthInMilliseconds = 4.0
    ''' <summary>
    ''' The half-maximum range uses 50% of the pulse peak.
    ''' </summary>
    Private Const PulseDurationThresholdPercentage = 0.5
    ''' <summary>
    ''' The default filter width is 19 sample intervals expressed in milliseconds.
    ''' </summary>
    Private Const FilterWidthFactor = 19

    Private Shared ReadOnly Log As New LogWrapper.Logger(GetType(PulseEvaluator).FullName)
    Private ReadOnly _wave As Single()
    Private ReadOnly _sampleIntervalInSeconds As Double
    Private ReadOnly _pulseWaveFilter As PulseWaveFilter
    ''' <summary>
    ''' Double.MinValue marks that no explicit width was given, so FilterWidthInMilliSeconds falls
    ''' back to the default.
    ''' </summary>
    Private ReadOnly _filterWidth As Double = Double.MinValue

    Friend ReadOnly Property FilterWidthInMilliSeconds As Double
        Get
            If _filterWidth > 0 Then Return _filterWidth
            ' For example, a sample interval of 0.0005 s gives 0.0005 * 1000 * 19 = 9.5 ms.
            Return _sampleIntervalInSeconds * 1000 * FilterWidthFactor
        End Get
    End Property

    Public Sub New(wave As Single(), sampleIntervalInSeconds As Double)
        If wave Is Nothing Then Throw New ArgumentNullException(NameOf(wave))
        If sampleIntervalInSeconds <= 0 Then Throw New ArgumentOutOfRangeException(NameOf(sampleIntervalInSeconds), sampleIntervalInSeconds, My.Resources.Strings.PulseEvaluator_HasToBeGreaterZero)

        _wave = wave
        _sampleIntervalInSeconds = sampleIntervalInSeconds
        _pulseWaveFilter = New PulseWaveFilter(FilterWidthInMilliSeconds)
    End Sub

    Public Sub New(wave As Single(), sampleIntervalInSeconds As Double, filterWidthInMilliseconds As Double)
        Me.New(wave, sampleIntervalInSeconds)
        If filterWidthInMilliseconds <= 0 Then Throw New ArgumentOutOfRangeException(NameOf(filterWidthInMilliseconds), filterWidthInMilliseconds, My.Resources.Strings.PulseEvaluator_HasToBeGreaterZero)

        _filterWidth = filterWidthInMilliseconds
        _pulseWaveFilter = New PulseWaveFilter(filterWidthInMilliseconds)
    End Sub

    Public Function Evaluate(staticBackgroundThreshold As Single) As PulseData
        ' This also keeps the empty array away from Average, which throws on an empty sequence.
        If _wave.Count = 0 Then Return PulseData.Empty

        Dim pulseThreshold = GetPulseThreshold(staticBackgroundThreshold)

        ' A negative threshold only comes from a negative wave mean (Single.MinValue), and it is
        ' treated as no pulses.
        If pulseThreshold < 0 Then Return PulseData.Empty

        Return EvaluatePulses(pulseThreshold)
    End Function

    Private Function EvaluatePulses(pulseThreshold As Single) As PulseData
        Dim filteredWave = _pulseWaveFilter.FilterWave(_wave, _sampleIntervalInSeconds)

        Dim rawPulses = GetRawPulsesFromThresholdToThreshold(filteredWave, pulseThreshold)
        ' Widening to the zero crossings reads the unfiltered wave, so the pulse edges follow the
        ' raw signal.
        rawPulses = ConvertToRawPulsesFromZeroToZero(rawPulses)

        ' The width check runs after widening, so widths are measured from zero crossing to zero
        ' crossing.
        Dim filteredPulses = FilterPulsesForPulseWidth(rawPulses)

        Dim pulses = ConvertToPulses(filteredPulses, pulseThreshold)

        Return New PulseData(pulseThreshold, pulses)
    End Function

    Private Function ConvertToRawPulsesFromZeroToZero(rawPulses As IEnumerable(Of Tuple(Of Integer, Integer))) As IEnumerable(Of Tuple(Of Integer, Integer))
        Dim zeroCrossValue As List(Of Tuple(Of Integer, Integer)) = New List(Of Tuple(Of Integer, Integer))
        If rawPulses.Count > 0 Then
            For i = 0 To rawPulses.Count - 1
                Dim rawPulsesArray = rawPulses.ToArray()
                Dim rawPulseResult = GetResultForRawPulse(rawPulsesArray, i)
                Dim rawPulse = rawPulses.ElementAtOrDefault(i)
                ' The widened range is added either way; this check only writes a debug log entry.
                If rawPulseResult.Item1 <= rawPulse.Item1 AndAlso rawPulseResult.Item2 >= rawPulse.Item2 Then
                    Log.Log(LogWrapper.LogLevel.Debug, "Border problem at index " & i)
                End If
                zeroCrossValue.Add(rawPulseResult)
            Next
        End If

        Return zeroCrossValue
    End Function

    Private Function GetResultForRawPulse(rawPulses As IEnumerable(Of Tuple(Of Integer, Integer)), currentRawPulseIndex As Integer) As Tuple(Of Integer, Integer)
        Dim index1 As Integer = GetZeroCutIndexLeft(rawPulses.ToArray(), currentRawPulseIndex)
        Dim index2 As Integer = GetZeroCutIndexRight(rawPulses.ToArray(), currentRawPulseIndex)
        If index1 < 0 Then
            Log.Log(LogWrapper.LogLevel.Debug, "Left Index below zero")
        End If
        If index2 < 0 Then
            Log.Log(LogWrapper.LogLevel.Debug, "Right Index below zero")
        End If

        Return New Tuple(Of Integer, Integer)(index1, index2)
    End Function

    Private Function GetZeroCutIndexLeft(rawPulses As IEnumerable(Of Tuple(Of Integer, Integer)), currentRawPulseIndex As Integer) As Integer
        Dim currentRawPulse = rawPulses.ElementAtOrDefault(currentRawPulseIndex)
        ' The left search starts at the previous raw pulse's end, or at index 0 for the first
        ' pulse, so it cannot reach back into an earlier pulse.
        Dim lastPulseMaxIndex = If(currentRawPulseIndex > 0, rawPulses.ElementAtOrDefault(currentRawPulseIndex - 1).Item2, 0)
        Dim [index] = GetZeroCutIndexLeftOrIntegerMin(currentRawPulse, lastPulseMaxIndex)

        ' If no sample is at or below zero, the edge becomes one sample before the raw start,
        ' clamped to 0. A raw start of 0 gives -1, then 0.
        [index] = If([index] <> Integer.MinValue, [index], currentRawPulse.Item1 - 1)
        [index] = If([index] >= 0, [index], 0)

        Return [index]
    End Function

    Private Function GetZeroCutIndexRight(rawPulses As IEnumerable(Of Tuple(Of Integer, Integer)), currentRawPulseIndex As Integer) As Integer
        Dim currentRawPulse = rawPulses.ElementAtOrDefault(currentRawPulseIndex)
        ' The right search is bounded by the next raw pulse's start, or by the last wave index.
        Dim nextRawPulseMinIndex = If(rawPulses.Count > currentRawPulseIndex + 1,
                                   rawPulses.ElementAtOrDefault(currentRawPulseIndex + 1).Item1,
                                   _wave.Count - 1)

        Dim [index] As Integer = GetZeroCutIndexRightOrIntegerMin(currentRawPulse, nextRawPulseMinIndex)
        If [index] = Integer.MinValue Then
            ' When the wave never falls to zero before the next pulse, the lowest sample in that
            ' stretch is used instead.
            [index] = GetZeroCutIndexRightMinimumSearch(currentRawPulse, nextRawPulseMinIndex)
        End If
        Return [index]
    End Function

    Private Function GetZeroCutIndexRightMinimumSearch(currentRawPulse As Tuple(Of Integer, Integer), nextRawPulseMinIndex As Integer) As Integer
        Dim minValue As Single = Single.MaxValue
        Dim minValueIndex As Integer = Integer.MinValue
        Dim rawPulseMaxIndex = currentRawPulse.Item2
        For i = rawPulseMaxIndex To nextRawPulseMinIndex
            If _wave(i) < minValue Then
                minValue = _wave(i)
                minValueIndex = i - 1
            End If
        Next
        minValueIndex = If(minValueIndex < currentRawPulse.Item2, currentRawPulse.Item2, minValueIndex)
        Return minValueIndex
    End Function

    Private Function GetZeroCutIndexRightOrIntegerMin(currentRawPulse As Tuple(Of Integer, Integer), nextRawPulseMinIndex As Integer) As Integer
        Dim [index] As Integer = Integer.MinValue
        Dim rawPulseMaxIndex = currentRawPulse.Item2
        For i = rawPulseMaxIndex To nextRawPulseMinIndex
            If _wave(i) <= 0 Then
                ' The first sample at or below zero ends the search, and the edge is the sample
                ' just before it, so the pulse ends on its last positive sample.
                [index] = i - 1
                Exit For
            End If
        Next

        Return [index]
    End Function

    Private Function GetZeroCutIndexLeftOrIntegerMin(currentRawPulse As Tuple(Of Integer, Integer), lastPulseMaxIndex As Integer) As Integer
        Dim [index] As Integer = Integer.MinValue
        Dim rawPulseMinIndex = lastPulseMaxIndex
        For i = rawPulseMinIndex To currentRawPulse.Item1
            If _wave(i) <= 0 Then
                ' There is no Exit For, so the last non-positive sample wins, which is the one
                ' nearest the pulse start; unlike the right edge, it includes that sample itself.
                [index] = i
            End If
        Next

        Return [index]
    End Function

    Private Function ConvertToPulses(filteredPulses As IEnumerable(Of Tuple(Of Integer, Integer)), pulseThreshold As Single) As IList(Of Pulse)
        Dim pulses = New List(Of Pulse)
        For Each pulse In filteredPulses
            pulses.Add(BuildPulse(pulse, pulseThreshold))
        Next
        Return pulses
    End Function

    Private Function BuildPulse(rawPulse As Tuple(Of Integer, Integer), pulseThreshold As Single) As Pulse
        Dim maximumValue = GetMaximumValue(rawPulse)

        Dim zeroThresholdIdx = GetThresholdIndices(rawPulse.Item1, rawPulse.Item2, maximumValue, pulseThreshold)
        Dim halfThresholdIdx = GetThresholdIndices(rawPulse.Item2, rawPulse.Item1, maximumValue, pulseThreshold)

        Dim pulseRange = New IndexRange(rawPulse.Item1, rawPulse.Item2)
        Dim zeroRange = New IndexRange(zeroThresholdIdx.Item1, halfThresholdIdx.Item1)
        Dim halfRange = New IndexRange(zeroThresholdIdx.Item2, halfThresholdIdx.Item2)

        Return New Pulse(pulseRange, zeroRange, halfRange, _sampleIntervalInSeconds, maximumValue)
    End Function

    Private Function GetMaximumValue(rawPulse As Tuple(Of Integer, Integer)) As Single
        Dim maximumValue As Single = Single.MinValue
        For idx = rawPulse.Item1 To rawPulse.Item2
            Dim value = _wave(idx)
            If (value > maximumValue) Then maximumValue = value
        Next
        Return maximumValue
    End Function

    Private Function GetThresholdIndices(rangeStart As Integer, rangeEnd As Integer, maximumValue As Single, pulseThreshold As Single) As Tuple(Of Integer, Integer)
        ' For example, a peak of 8 gives a half threshold of 4.
        Dim halfThreshold = maximumValue * PulseDurationThresholdPercentage
        Dim zeroThresholdIndex As Integer = -1
        Dim halfThresholdIndex As Integer = -1

        ' The step sign lets one routine scan in either direction; equal bounds run a single
        ' iteration.
        Dim direction = If(rangeEnd > rangeStart, 1, -1)
        For idx = rangeStart To rangeEnd Step direction
            Dim value = _wave(idx)

            If Not IsSet(zeroThresholdIndex) AndAlso value >= pulseThreshold Then zeroThresholdIndex = idx
            If Not IsSet(halfThresholdIndex) AndAlso value >= halfThreshold Then halfThresholdIndex = idx

            ' Stops early once both levels have been found.
            If IsSet(zeroThresholdIndex) AndAlso IsSet(halfThresholdIndex) Then Exit For
        Next

        Return New Tuple(Of Integer, Integer)(zeroThresholdIndex, halfThresholdIndex)
    End Function

    Private Shared Function IsSet(indexValue As Integer) As Boolean
        Return Not indexValue = -1
    End Function

    Friend Function GetRawPulsesFromThresholdToThreshold(filteredWave As Single(), pulseThreshold As Single) As IEnumerable(Of Tuple(Of Integer, Integer))
        Dim pulses = New List(Of Tuple(Of Integer, Integer))()
        Dim currentPulseStartIndex = -1

        ' The loop bound uses _wave, which works because FilterWave returns an array of the same
        ' length.
        For idx = 0 To _wave.Count - 1
            ' A run starts at a sample strictly above the threshold and ends at the sample before
            ' one at or below it. With threshold 1 and values [0, 2, 3, 1, 0], the run is (1, 2).
            If OutOfPulseAndWaveIsNotEmpty(currentPulseStartIndex, filteredWave(idx), pulseThreshold) Then

                currentPulseStartIndex = idx

            ElseIf InPulse(currentPulseStartIndex) AndAlso
                CurrentValueIsThresholdOrLess(filteredWave(idx), pulseThreshold) Then

                pulses.Add(New Tuple(Of Integer, Integer)(currentPulseStartIndex, idx - 1))
                currentPulseStartIndex = -1
            End If
        Next

        ' A run still open at the end of the wave is closed at the last index.
        AddLastTruncatedPulse(currentPulseStartIndex, filteredWave.Count - 1, pulses)

        Return pulses
    End Function

    Private Shared Function CurrentValueIsThresholdOrLess(currentValue As Single, pulseThreshold As Single) As Boolean
        Return currentValue <= pulseThreshold
    End Function

    Private Shared Function InPulse(currentPulseStartIndex As Integer) As Boolean
        Return Not currentPulseStartIndex = -1
    End Function

    Private Shared Function OutOfPulseAndWaveIsNotEmpty(currentPulseStartIndex As Integer,
                                                        currentValue As Single,
                                                        pulseThreshold As Single) As Boolean
        Return currentPulseStartIndex = -1 AndAlso
            currentValue > pulseThreshold
    End Function

    Private Shared Sub AddLastTruncatedPulse(currentPulseStartIndex As Integer,
                                             currentPulseEndIndex As Integer,
                                             pulses As ICollection(Of Tuple(Of Integer, Integer)))
        If currentPulseStartIndex <> -1 Then
            pulses.Add(New Tuple(Of Integer, Integer)(currentPulseStartIndex, currentPulseEndIndex))
        End If
    End Sub

    Private Function GetPulseThreshold(staticBackgroundThreshold As Single) As Single
        ' A zero or negative static threshold selects the dynamic one.
        If staticBackgroundThreshold > 0 Then _
            Return staticBackgroundThreshold * StaticBackgroundThresholdFactor

        Return GetDynamicPulseThreshold()
    End Function

    Private Function GetDynamicPulseThreshold() As Single
        Dim averageWaveValue = _wave.Average()
        If averageWaveValue < 0 Then _
            Return Single.MinValue

        ' For example, a mean of 20 gives a threshold of 1.
        Return averageWaveValue * DynamicBackgroundThresholdFactor
    End Function

    Private Function FilterPulsesForPulseWidth(filteredPulses As IEnumerable(Of Tuple(Of Integer, Integer))) As List(Of Tuple(Of Integer, Integer))
        Const minimumPulseWidthInSeconds = MinimumPulseWidthInMilliseconds / 1000.0

        Dim resultPassedPulses = New List(Of Tuple(Of Integer, Integer))()
        For Each pulse In filteredPulses
            ' The width counts samples inclusively. The range (10, 13) at 1 ms is 4 ms, which
            ' passes because the test is strictly less than.
            Dim pulseWidthInSeconds = (pulse.Item2 - pulse.Item1 + 1) * _sampleIntervalInSeconds
            If pulseWidthInSeconds < minimumPulseWidthInSeconds Then Continue For
            resultPassedPulses.Add(pulse)
        Next
        Return resultPassedPulses
    End Function
End Class
End Namespace
