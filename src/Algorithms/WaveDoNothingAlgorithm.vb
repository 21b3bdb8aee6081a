' Placeholder algorithm on wave input: it can always run, always returns a new ValueEmpty and
' treats every result as valid.
Imports Obdedex.MeasurementFramework.Values

Namespace Obdedex.MeasurementFramework.Algorithms
''' <summary>
''' The algorithm does nothing.
''' </summary>
Public Class WaveDoNothingAlgorithm
    Inherits Management.Algorithm(Of Management.WaveAlgorithmInput, ValueEmpty)

    Protected Overrides Function CalculateInternal(input As Management.WaveAlgorithmInput) As ValueEmpty
        Return New ValueEmpty()
    End Function

    Protected Overrides Function CanCalculateInternal(input As Management.WaveAlgorithmInput) As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Reports the input wave's own unit, so callers that ask for a result unit still get a
    ''' meaningful one.
    ''' </summary>
    Protected Overrides Function GetResultUnitInternal(input As Management.WaveAlgorithmInput) As Units.AtomUnit
        Return input.Wave.Unit
    End Function

    Protected Overrides Function IsValidResultInternal(value As ValueEmpty) As Boolean
        Return True
    End Function

End Class
End Namespace
