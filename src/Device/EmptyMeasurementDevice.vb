Imports Obdedex.MeasurementFramework.Types

Namespace Obdedex.MeasurementFramework.Device
    ''' <summary>
    ''' Stands for "no device": the device of every new measurement item. It has no connection to
    ''' open or close and reports the empty device type unless another one is read from XML.
    ''' </summary>
    Public Class EmptyMeasurementDevice
        Inherits MeasurementDevice

        Private _deviceType As DeviceType = StandardDeviceTypes.Empty

        Public Sub New()
            MyBase.New(DeviceConcreteInformation.Empty())
        End Sub

        Public Overrides ReadOnly Property DeviceState As DeviceState
            Get
                Return DeviceState.Unknown
            End Get
        End Property

        ''' <summary>
        ''' There is no device to connect to, so nothing happens.
        ''' </summary>
        Public Overrides Sub OpenConnection()
        End Sub

        ''' <summary>
        ''' There is no device to disconnect from, so nothing happens.
        ''' </summary>
        Public Overrides Sub CloseConnection()
        End Sub

        Protected Overrides Property DeviceTypeInternal As DeviceType
            Get
                Return Me._deviceType
            End Get
            Set(value As DeviceType)
                Me._deviceType = value
            End Set
        End Property
    End Class
End Namespace
