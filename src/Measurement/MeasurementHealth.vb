Namespace Obdedex.MeasurementFramework.Measurement
    ''' <summary>
    ''' Health of a <see cref="SingleMeasurement"/> or of one <see cref="MeasurementItem"/>. Every new
    ''' measurement and item starts as <see cref="MeasurementHealth.Unknown"/>.
    ''' </summary>
    Public Enum MeasurementHealth
        ''' <summary>
        ''' Nothing is known about the health yet.
        ''' </summary>
        Unknown = 0

        ''' <summary>
        ''' The measurement or value is valid.
        ''' </summary>
        Ok = 1

        ''' <summary>
        ''' An error occurred while measuring or calculating.
        ''' </summary>
        Faulted = 2
    End Enum
End Namespace
