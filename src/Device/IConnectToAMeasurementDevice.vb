Namespace Obdedex.MeasurementFramework.Device
    ''' <summary>
    ''' Opens and closes the connection to a measurement device.
    ''' </summary>
    Public Interface IConnectToAMeasurementDevice
        ''' <summary>
        ''' Connects to the device.
        ''' </summary>
        Sub OpenConnection()

        ''' <summary>
        ''' Closes the connection to the device.
        ''' </summary>
        Sub CloseConnection()
    End Interface
End Namespace
