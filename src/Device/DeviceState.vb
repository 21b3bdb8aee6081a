Namespace Obdedex.MeasurementFramework.Device
    ''' <summary>
    ''' State of a <see cref="MeasurementDevice"/>.
    ''' </summary>
    Public Enum DeviceState
        ''' <summary>
        ''' The state of the device is not known.
        ''' </summary>
        Unknown = 0
    End Enum
End Namespace
