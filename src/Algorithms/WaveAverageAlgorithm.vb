Imports Obdedex.MeasurementFramework.Algorithms.Management
Imports Obdedex.MeasurementFramework.Units
Imports Obdedex.MeasurementFramework.Values

Namespace Obdedex.MeasurementFramework.Algorithms

    ''' <summary>Calculates the average of the wave's samples in the wave's unit. Which samples count
    ''' is controlled by overriding <see cref="IsValidNumber" />; NaN samples never count. The result
    ''' is NaN (invalid) when no sample counts.</summary>
    Public Class WaveAverageAlgorithm
        Inherits Algorithm(Of WaveAlgorithmInput, ValueOfDouble)

#Region "Methods"

#Region "Algorithm Implementation"

        ''' <inheritdoc cref="Algorithm(Of TInput, TResult).CalculateInternal" />
        Protected Overrides Function CalculateInternal(input As WaveAlgorithmInput) As ValueOfDouble
            Dim sum As Double = 0
            Dim count As Integer = 0
            For Each number In input.Wave.Data.Wave
                If IsValidNumber(number) Then
                    sum += number
                    count += 1
                End If
            Next
            Dim average As Double = Double.NaN
            If count > 0 Then
                average = sum / count
            End If
            Return New ValueOfDouble(average, input.Wave.SignificantDigits, input.Wave.Unit)
        End Function

        ''' <summary>Determines whether the sample is taken into the average.</summary>
        Protected Overridable Function IsValidNumber(number As Single) As Boolean
            Return Not Single.IsNaN(number)
        End Function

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
