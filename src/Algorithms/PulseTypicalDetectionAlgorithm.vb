' Picks out the typical pulses from the result of the wrapped PulseDetectionAlgorithm. Pulses are
' grouped by width, and those within 20% of the mean width are kept. Of those, only the longest
' uninterrupted run in the original pulse order is returned. The flow runs CalculateInternal, then
' CalculateResult, then GetTypicalPulses, then GetAllTypicalPulses for the width filter, then the
' sort and the run search. Fewer than five width-matching pulses give an empty list, and results
' are cached per trigger wave in Cache.
Imports Obdedex.MeasurementFramework.Values

Namespace Obdedex.MeasurementFramework.Algorithms
''' <summary>
''' Algorithm for detecting typical (similiar) pulses from all pulses in pulse data.
''' </summary>
Public Class PulseTypicalDetectionAlgorithm
    Inherits PulseDetectionBase

    ''' <summary>
    ''' Fraction of the average width allowed on each side; 0.2 keeps widths within ±20% of the
    ''' mean, with the bounds rounded to whole widths by CInt.
    ''' </summary>
    Private Const TypicalPulseWidthTolerance As Double = 0.2
    ''' <summary>
    ''' Below this many width-matching pulses no run is searched and the returned list stays empty.
    ''' </summary>
    Private Const MinPulseCountForTypical As Integer = 5

    ''' <summary>
    ''' Keyed only by the trigger wave, so other parts of the input take no part in the lookup.
    ''' </summary>
    Protected Cache As New Management.AlgorithmCache
    ''' <summary>
    ''' Supplies the full pulse list, the CanCalculate answer and the result unit.
    ''' </summary>
    Private ReadOnly _pulseDetectionAlgorithm As PulseDetectionAlgorithm

    Public Sub New(pulseDetectionAlgorithm As PulseDetectionAlgorithm)
        Me._pulseDetectionAlgorithm = pulseDetectionAlgorithm
    End Sub

    Protected Overrides Function CalculateInternal(input As Management.WaveTriggerWaveAndDoubleAlgorithmInput) As ValueOfPulse
        Dim result As ValueBase = Nothing
        ' Results are cached per trigger wave, as the pulse detection caches them. A Nothing
        ' result is not cached, so it is recalculated on the next call.
        If (Not Cache.TryGetValue(input.TriggerWave, result)) Then
            result = CalculateResult(input)
            If (result IsNot Nothing) Then Cache.Add(input.TriggerWave, result)
        End If
        Return CType(result, ValueOfPulse)
    End Function

    Friend Function CalculateResult(input As Management.WaveTriggerWaveAndDoubleAlgorithmInput) As ValueOfPulse
        ' Nothing from the wrapped detection is passed on as Nothing, which CalculateInternal then
        ' leaves uncached.
        Dim allPulses = Me._pulseDetectionAlgorithm.Calculate(input)
        If (allPulses IsNot Nothing) Then
            Dim typicalPulsesData = GetTypicalPulses(allPulses.Data)
            ' The unit of the full detection result is kept for the filtered pulses.
            Return New ValueOfPulse(typicalPulsesData, allPulses.Unit)
        End If
        Return Nothing
    End Function

    Private Shared Function GetTypicalPulses(allPulses As PulseData) As PulseData
        ' An empty pulse list must return early, because GetAllTypicalPulses calls Keys.Max, which
        ' throws on an empty dictionary.
        If (allPulses.PulseCount <> 0) Then
            Return GetTypicalPulseList(allPulses)
        End If
        'return empty pulse data
        Return New PulseData(allPulses.PulseThreshold, New Pulse() {})
    End Function

    Private Shared Function GetTypicalPulseList(allPulses As PulseData) As PulseData
        ' Typical pulses come back grouped by ascending width, not in time order.
        Dim typicalPulses = GetAllTypicalPulses(allPulses)
        Dim typicalPulsesNotInterruptedByUntypical As New List(Of Pulse)
        If (typicalPulses.Count >= MinPulseCountForTypical) Then
            ' Sorting by ZeroRange.Min puts them back into time order, so they can be matched
            ' against the original sequence.
            typicalPulses.Sort(AddressOf ComparePulsesForSort)
            typicalPulsesNotInterruptedByUntypical.AddRange(GetTypicalPulsesInLineNotInterruptedByUntypical(typicalPulses, allPulses.Pulses))
        End If
        ' The full count of width-matching pulses is passed on even when the returned list is
        ' shorter or empty.
        Return New PulseData(allPulses.PulseThreshold, typicalPulsesNotInterruptedByUntypical, typicalPulses.Count)
    End Function

    ''' <summary>
    ''' Walks all pulses in order and advances an index into the sorted typical list on each Equals
    ''' match; a non-matching pulse ends the current run. This relies on allPulses listing the
    ''' typical pulses in the same order as the sort. Example: A B x C D E, with x untypical, gives
    ''' runs [A,B] and [C,D,E], and the longer run wins.
    ''' </summary>
    Private Shared Function GetTypicalPulsesInLineNotInterruptedByUntypical(typicalPulses As IList(Of Pulse), allPulses As IEnumerable(Of Pulse)) As List(Of Pulse)
        Dim typicalInLine As New List(Of List(Of Pulse))
        Dim i As Integer
        If (typicalPulses.Count > 0) Then
            Dim currentInLine = New List(Of Pulse)

            For Each pulse In allPulses
                ' Once every typical pulse has been matched, the remaining pulses can't extend or
                ' start a run.
                If (typicalPulses.Count = i) Then Exit For

                Dim typicalPulse = typicalPulses(i)
                If (pulse.Equals(typicalPulse)) Then
                    currentInLine.Add(typicalPulse)
                    i += 1
                Else
                    ' Closes the current run; it is kept only if it is nonempty and at least as
                    ' long as the last kept run.
                    AddLastIfMore(currentInLine, typicalInLine)
                    currentInLine = New List(Of Pulse)
                End If
            Next


            ' The run still open when the loop ends has not been offered yet.
            AddLastIfMore(currentInLine, typicalInLine)

        End If
        Return GetPulsesWithMaxCountInLine(typicalInLine)



    End Function

    ''' <summary>
    ''' Keeps the kept runs nondecreasing in length. maxLineCount is the last run's length only when
    ''' that run is longer than the current one, else 0. Example: with a last run of 3, a current
    ''' run of 2 is not added, and a current run of 4 is added. An empty run is never added.
    ''' </summary>
    Private Shared Sub AddLastIfMore(currentInLine As List(Of Pulse), typicalInLine As List(Of List(Of Pulse)))
        Dim maxLineCount As Integer = 0
        If (typicalInLine.Count > 0) AndAlso Not typicalInLine.Last.Count <= currentInLine.Count Then
            maxLineCount = typicalInLine.Last.Count
        End If

        If (currentInLine.Count > maxLineCount) Then
            typicalInLine.Add(currentInLine)
        End If
    End Sub

    Private Shared Function GetPulsesWithMaxCountInLine(typicalInLine As List(Of List(Of Pulse))) As List(Of Pulse)
        Dim maxCount As Integer = 0
        For Each pulses In typicalInLine
            If (pulses.Count > maxCount) Then
                maxCount = pulses.Count
            End If
        Next

        ' Where several runs share the longest length, the earliest one is returned.
        Return (From pulses In typicalInLine Where pulses.Count = maxCount).First
    End Function

    ''' <summary>
    ''' Compare pulses by zero range min value
    ''' </summary>
    Private Shared Function ComparePulsesForSort(x As Pulse, y As Pulse) As Integer
        If x Is Nothing Then
            If y Is Nothing Then Return 0
            Return -1
        End If
        If y Is Nothing Then Return 1
        ' The sign of the difference orders pulses by ascending ZeroRange.Min; Nothing sorts
        ' before any pulse.
        Return x.ZeroRange.Min - y.ZeroRange.Min
    End Function

    Private Shared Function GetAllTypicalPulses(allPulses As PulseData) As List(Of Pulse)
        ' Grouping by width lets the range filter below select whole width groups at once.
        Dim listOfWidth = GetSortedPulsesForWidth(allPulses.Pulses)
        Dim averagePulseWidth = GetAveragePulseWidth(listOfWidth)
        Dim pulseWidthWithTolerance = GetWidthRangeWithTolerance(listOfWidth, averagePulseWidth, TypicalPulseWidthTolerance)
        Return GetTypicalPulses(listOfWidth, pulseWidthWithTolerance)
    End Function

    Private Shared Function GetTypicalPulses(listOfWidth As SortedDictionary(Of Integer, List(Of Pulse)), range As Tuple(Of Integer, Integer)) As List(Of Pulse)
        Dim list As New List(Of Pulse)
        ' Both range ends are inclusive, and widths with no pulses are skipped, so the output is
        ' grouped by ascending width.
        For i = range.Item1 To range.Item2
            If (listOfWidth.ContainsKey(i)) Then
                list.AddRange(listOfWidth(i))
            End If
        Next
        Return list
    End Function

    Private Shared Function GetWidthRangeWithTolerance(listOfWidth As SortedDictionary(Of Integer, List(Of Pulse)), averagePulseWidth As Double, typicalPulseWidthTolerance As Double) As Tuple(Of Integer, Integer)
        ' Example: widths 10, 10, 10 and 12 give average 10.5 and offset 2.1, so the range is
        ' CInt(8.4)=8 to CInt(12.6)=13, which is then clamped to the largest width 12.
        Dim widthOffset = averagePulseWidth * typicalPulseWidthTolerance
        Dim minWidth As Integer = CInt(averagePulseWidth - widthOffset)
        Dim maxWidth As Integer = CInt(averagePulseWidth + widthOffset)
        ' Only the upper bound is clamped to an existing width; the lower bound stops at zero.
        If (minWidth < 0) Then minWidth = 0
        If (maxWidth > listOfWidth.Keys.Max) Then maxWidth = listOfWidth.Keys.Max
        Return New Tuple(Of Integer, Integer)(minWidth, maxWidth)
    End Function

    Private Shared Function GetSortedPulsesForWidth(allPulses As IEnumerable(Of Pulse)) As SortedDictionary(Of Integer, List(Of Pulse))
        Dim listOfWidth As New SortedDictionary(Of Integer, List(Of Pulse))
        For Each pulse In allPulses
            ' Width is measured over the threshold range and stored under an Integer key, so
            ' pulses of equal width share one list.
            Dim pulseWidth = pulse.ThresholdRange.Max - pulse.ThresholdRange.Min
            If (Not listOfWidth.ContainsKey(pulseWidth)) Then
                listOfWidth.Add(pulseWidth, New List(Of Pulse))
            End If
            listOfWidth(pulseWidth).Add(pulse)
        Next
        Return listOfWidth
    End Function

    Private Shared Function GetAveragePulseWidth(listOfWidth As IEnumerable(Of KeyValuePair(Of Integer, List(Of Pulse)))) As Double
        Dim averagePulseWidth As Double
        Dim pulseCount As Integer
        For Each kv In listOfWidth
            ' Each width is weighted by how many pulses have it, giving the mean over pulses
            ' rather than over distinct widths.
            averagePulseWidth += (kv.Key * kv.Value.Count)
            pulseCount += kv.Value.Count
        Next
        averagePulseWidth /= pulseCount
        Return averagePulseWidth
    End Function

    Protected Overrides Function CanCalculateInternal(ByVal input As Management.WaveTriggerWaveAndDoubleAlgorithmInput) As Boolean
        ' Checks and units come straight from the wrapped detection, because the filter changes
        ' neither.
        Return Me._pulseDetectionAlgorithm.CanCalculate(input)
    End Function

    Protected Overrides Function GetResultUnitInternal(ByVal input As Management.WaveTriggerWaveAndDoubleAlgorithmInput) As Units.AtomUnit
        Return Me._pulseDetectionAlgorithm.GetResultUnit(input)
    End Function

    Protected Overrides Function IsValidResultInternal(ByVal value As ValueOfPulse) As Boolean
        ' Any pulse result, including an empty list, counts as valid.
        Return True
    End Function
End Class
End Namespace
