' Common base for algorithms that turn a single wave input into a time interval value.
Imports Obdedex.MeasurementFramework.Algorithms.Management
Imports Obdedex.MeasurementFramework.Values

Namespace Obdedex.MeasurementFramework.Algorithms
Public MustInherit Class IntervalAlgorithm
    Inherits Algorithm(Of WaveAlgorithmInput, ValueOfTimeInterval)

    Public Sub New()
    End Sub

End Class
End Namespace
