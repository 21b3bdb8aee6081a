' Averages wave samples like the base average, but also leaves out every sample exactly equal to
' zero.
Namespace Obdedex.MeasurementFramework.Algorithms
''' <summary>
''' Algorithm without zero average.
''' </summary>
Public Class WaveAverageWithoutZeroAlgorithm
    Inherits WaveAverageAlgorithm

    Protected Overrides Function IsValidNumber(number As Single) As Boolean
        Return number <> 0 AndAlso MyBase.IsValidNumber(number)
    End Function

End Class
End Namespace
