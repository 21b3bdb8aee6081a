' Finds the largest sample of a wave and returns it as a ValueOfDouble carrying the wave's own
' unit and significant digits. CalculateInternal handles an empty wave first by returning NaN,
' which IsValidResultInternal then rejects. Otherwise it looks up a per-instance cache keyed by
' the wave and calls the overridable GetExtremum only on a miss, storing that result for later
' calls. A subclass that overrides GetExtremum changes which sample is picked but keeps the same
' empty check and caching path.
Imports Obdedex.MeasurementFramework.Algorithms.Management
Imports Obdedex.MeasurementFramework.Units
Imports Obdedex.MeasurementFramework.Values

Namespace Obdedex.MeasurementFramework.Algorithms

    ''' <summary>Calculates the maximum value of the wave.</summary>
    Public Class WaveMaxValueAlgorithm
        Inherits Algorithm(Of WaveAlgorithmInput, ValueOfDouble)

#Region "Fields"

        Private ReadOnly _cache As New AlgorithmCache(Of ValueOfDouble)

#End Region

#Region "Methods"

#Region "Algorithm Implementations"

        ''' <inheritdoc cref="Algorithm{TInput,TResult}.CalculateInternal" />
        Protected Overrides Function CalculateInternal(input As WaveAlgorithmInput) As ValueOfDouble
            Dim maxValue As ValueOfDouble = Nothing
            Dim wave = input.Wave.Data.Wave
            ' Checked before the cache lookup, so empty waves are never cached, and Max below is
            ' never called on an empty sequence, where it would throw.
            If wave.Count = 0 Then
                Return GetValueOfDouble(Double.NaN, input)
            End If
            ' The Boolean result is discarded; the Nothing check below decides whether this was a
            ' hit.
            _cache.TryGetValue(input.Wave, maxValue)
            If maxValue IsNot Nothing Then
                Return maxValue
            End If
            Dim extremum As Single = GetExtremum(wave)
            ' The Single extremum widens to Double here with no rounding.
            maxValue = GetValueOfDouble(extremum, input)
            _cache.Add(input.Wave, maxValue)
            Return maxValue
        End Function

        Private Function GetValueOfDouble(value As Double, input As WaveAlgorithmInput) As ValueOfDouble
            Return New ValueOfDouble(value, input.Wave.SignificantDigits, input.Wave.Unit)
        End Function

        ''' <summary>Gives back the biggest value of the wave.</summary>
        Protected Overridable Function GetExtremum(wave As IEnumerable(Of Single)) As Single
            Return wave.Max()
        End Function

        ''' <inheritdoc cref="Algorithm{TInput,TResult}.CanCalculateInternal" />
        Protected Overrides Function CanCalculateInternal(input As WaveAlgorithmInput) As Boolean
            Return True
        End Function

        ''' <inheritdoc cref="Algorithm{TInput,TResult}.GetResultUnitInternal" />
        Protected Overrides Function GetResultUnitInternal(input As WaveAlgorithmInput) As AtomUnit
            Return input.Wave.Unit
        End Function

        ''' <inheritdoc cref="Algorithm{TInput,TResult}.IsValidResultInternal" />
        Protected Overrides Function IsValidResultInternal(value As ValueOfDouble) As Boolean
            ' This rejects the NaN produced for an empty wave.
            Return Not Double.IsNaN(value.Data)
        End Function

#End Region

#End Region

    End Class

End Namespace
