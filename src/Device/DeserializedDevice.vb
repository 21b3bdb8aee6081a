Imports Obdedex.MeasurementFramework.Types

Namespace Obdedex.MeasurementFramework.Device
    ''' <summary>
    ''' The device a measurement item gets when it is read from XML. It carries only the stored
    ''' identity (device information and device type); there is no real device behind it, so the
    ''' connection members do nothing.
    ''' </summary>
    Public Class DeserializedDevice
        Inherits MeasurementDevice

        Private _deviceType As DeviceType = StandardDeviceTypes.Empty

        ''' <summary>
        ''' Used by the XML reader; the stored values replace the empty ones afterwards.
        ''' </summary>
        Public Sub New()
            MyBase.New(DeviceConcreteInformation.Empty())
        End Sub

        Public Overrides ReadOnly Property DeviceState As DeviceState
            Get
                Return DeviceState.Unknown
            End Get
        End Property

        ''' <summary>
        ''' A deserialized device cannot be connected, so nothing happens.
        ''' </summary>
        Public Overrides Sub OpenConnection()
        End Sub

        ''' <summary>
        ''' A deserialized device cannot be connected, so nothing happens.
        ''' </summary>
        Public Overrides Sub CloseConnection()
        End Sub

        ''' <summary>
        ''' Holds the device type read from XML.
        ''' </summary>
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
