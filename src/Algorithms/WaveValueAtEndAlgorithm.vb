Imports Obdedex.MeasurementFramework.Algorithms.Management
Imports Obdedex.MeasurementFramework.Units
Imports Obdedex.MeasurementFramework.Values

Namespace Obdedex.MeasurementFramework.Algorithms

    ''' <summary>
    ''' Returns the last sample of the wave in the wave's unit, or NaN for a missing or empty wave.
    ''' Results are not cached.
    ''' </summary>
    Public Class WaveValueAtEndAlgorithm
        Inherits Algorithm(Of WaveAlgorithmInput, ValueOfDouble)

#Region "Methods"

#Region "Algorithm Implementation"

        ''' <inheritdoc cref="Algorithm(Of TInput, TResult).CalculateInternal" />
        Protected Overrides Function CalculateInternal(input As WaveAlgorithmInput) As ValueOfDouble
            Dim result As New ValueOfDouble(input.Wave.SignificantDigits, input.Wave.Unit)
            Dim waveArray = input.Wave.Data.Wave
            ' This guard is needed before Last, which throws on an empty array.
            If waveArray Is Nothing OrElse waveArray.Count = 0 Then
                result.SetData(Double.NaN)
            Else
                SetValue(waveArray, result)
            End If
            Return result
        End Function

        ''' <summary>
        ''' The caller must pass a non-empty array.
        ''' </summary>
        Protected Sub SetValue(waveArray As Single(),
                                         result As ValueOfDouble)
            result.SetData(waveArray.Last())
        End Sub

        ''' <inheritdoc cref="Algorithm(Of TInput, TResult).CanCalculateInternal" />
        Protected Overrides Function CanCalculateInternal(input As WaveAlgorithmInput) As Boolean
            Return True
        End Function

        ''' <inheritdoc cref="Algorithm(Of TInput, TResult).GetResultUnitInternal" />
        Protected Overrides Function GetResultUnitInternal(input As WaveAlgorithmInput) As AtomUnit
            Return input.Wave.Unit
        End Function

        ''' <inheritdoc cref="Algorithm(Of TInput, TResult).IsValidResultInternal" />
        Protected Overrides Function IsValidResultInternal(value As ValueOfDouble) As Boolean
            Return Not Double.IsNaN(value.Data)
        End Function

#End Region

#End Region

    End Class

End Namespace
