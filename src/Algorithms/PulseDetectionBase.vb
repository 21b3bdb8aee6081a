' Common abstract base for pulse detectors; derived-result algorithms accept any subclass of this
' type as their detector.
Imports Obdedex.MeasurementFramework.Algorithms.Management
Imports Obdedex.MeasurementFramework.Values

Namespace Obdedex.MeasurementFramework.Algorithms
    Public MustInherit Class PulseDetectionBase
        Inherits Algorithm(Of WaveTriggerWaveAndDoubleAlgorithmInput, ValueOfPulse)
        Protected Sub New()
        End Sub
    End Class
End Namespace
