Namespace Obdedex.MeasurementFramework.Algorithms

    ''' <summary>Calculates the minimum value of the wave. The empty check, the cache, the unit and
    ''' the validity come from <see cref="WaveMaxValueAlgorithm"/>; only the extremum differs.</summary>
    Public Class WaveMinValueAlgorithm
        Inherits WaveMaxValueAlgorithm

        ''' <summary>Gives back the smallest value of the wave.</summary>
        Protected Overrides Function GetExtremum(wave As IEnumerable(Of Single)) As Single
            Return wave.Min()
        End Function

    End Class

End Namespace
