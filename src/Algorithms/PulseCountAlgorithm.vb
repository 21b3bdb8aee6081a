Imports Obdedex.MeasurementFramework.Algorithms.Management
Imports Obdedex.MeasurementFramework.Units
Imports Obdedex.MeasurementFramework.Values

Namespace Obdedex.MeasurementFramework.Algorithms
''' <summary>
''' Reports how many pulses the supplied pulse detection finds in the input, as a unitless integer
''' result.
''' </summary>
Public Class PulseCountAlgorithm
    Inherits PulseDerivedResultAlgorithm(Of ValueOfInteger)

    ''' <summary>
    ''' The detection is handed to the base class and later reached through PulseDetection when a
    ''' result is calculated.
    ''' </summary>
    Public Sub New(pulseDetection As PulseDetectionBase)
        MyBase.New(pulseDetection)
    End Sub

    Protected Overrides Function CalculateInternal(input As WaveTriggerWaveAndDoubleAlgorithmInput) As ValueOfInteger
        Dim pulseCountResult As ValueOfInteger = Nothing
        ' Detection is invoked on every calculation; its Data.PulseCount becomes the result, so a
        ' detection reporting 3 pulses yields 3.
        Dim pulse = PulseDetection.Calculate(input)
        ' Returns Nothing, not zero, when detection yields no result or no data.
        If pulse IsNot Nothing AndAlso pulse.Data IsNot Nothing Then
            pulseCountResult = New ValueOfInteger(pulse.Data.PulseCount)
        End If
        Return pulseCountResult
    End Function

    Protected Overrides Function GetResultUnitInternal(input As WaveTriggerWaveAndDoubleAlgorithmInput) _
        As AtomUnit
        ' A pulse count has no unit.
        Return StandardUnits.Empty
    End Function
End Class
End Namespace
