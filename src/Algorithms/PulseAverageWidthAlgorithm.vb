' Average pulse width: passes each pulse's zero-range time span to the shared base calculation,
' with a shift count of one.
Imports Obdedex.MeasurementFramework.Values

Namespace Obdedex.MeasurementFramework.Algorithms
Public Class PulseAverageWidthAlgorithm
    Inherits PulseAverageWidthDurationAlgorithmBase

    Public Sub New(pulseDetection As PulseDetectionBase)
        MyBase.New(pulseDetection)
    End Sub

    Protected Overrides Function GetParameter(pulse As Pulse) As Range(Of Double)
        Return pulse.ZeroRangeTime
    End Function

    Protected Overrides Function GetShiftCount() As Integer
        Return 1
    End Function
End Class
End Namespace
