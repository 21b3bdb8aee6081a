' Produces a time interval that covers the whole wave, from its data start time to its end time,
' in seconds and with the wave's significant digits.
Imports Obdedex.MeasurementFramework.Algorithms.Management
Imports Obdedex.MeasurementFramework.Units
Imports Obdedex.MeasurementFramework.Values

Namespace Obdedex.MeasurementFramework.Algorithms
Public Class FullIntervalAlgorithm
    Inherits IntervalAlgorithm

    Protected Overrides Function CalculateInternal(input As WaveAlgorithmInput) As ValueOfTimeInterval
        Dim data = New TimeIntervalData(input.Wave.Data.StartTime, input.Wave.Data.EndTime)

        Return New ValueOfTimeInterval(data, input.Wave.SignificantDigits, StandardUnits.Second)
    End Function

    ''' <summary>
    ''' Any wave input is accepted and any result counts as valid, since the interval comes straight
    ''' from the wave's own bounds.
    ''' </summary>
    Protected Overrides Function CanCalculateInternal(input As WaveAlgorithmInput) As Boolean
        Return True
    End Function

    Protected Overrides Function GetResultUnitInternal(input As WaveAlgorithmInput) As AtomUnit
        Return StandardUnits.Second
    End Function

    Protected Overrides Function IsValidResultInternal(value As ValueOfTimeInterval) As Boolean
        Return True
    End Function
End Class
End Namespace
