Namespace Obdedex.MeasurementFramework.Device
    ''' <summary>
    ''' The device a measurement item gets when it is read from XML. It carries only the stored
    ''' identity (device information and device type); there is no real device behind it, so, like
    ''' the empty device, it has no connection and keeps the device type it is given.
    ''' </summary>
    Public Class DeserializedDevice
        Inherits EmptyMeasurementDevice

    End Class
End Namespace
