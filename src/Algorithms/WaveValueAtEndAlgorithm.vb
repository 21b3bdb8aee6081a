Imports Obdedex.MeasurementFramework.Values

Namespace Obdedex.MeasurementFramework.Algorithms

    ''' <summary>
    ''' Returns the last sample of the wave in the wave's unit, or NaN for a missing or empty wave.
    ''' Results are not cached. Everything but the sample taken comes from
    ''' <see cref="WaveValueAtBeginAlgorithm"/>, whose Equals keeps the two types apart.
    ''' </summary>
    Public Class WaveValueAtEndAlgorithm
        Inherits WaveValueAtBeginAlgorithm

        ''' <summary>
        ''' The caller must pass a non-empty array.
        ''' </summary>
        Protected Overrides Sub SetValue(waveArray As Single(),
                                         result As ValueOfDouble)
            result.SetData(waveArray.Last())
        End Sub

    End Class

End Namespace
