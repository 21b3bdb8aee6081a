' Immutable record of a sensor type, a device type and a source item type. All three are set once
' in the constructor and exposed through read-only properties.
Imports Obdedex.MeasurementFramework.Types

Namespace Obdedex.MeasurementFramework.Algorithms.Management
    Public Class ResultSensorAndDevice
        Public ReadOnly Property SensorType As SensorType
            Get
                Return _sensorType
            End Get
        End Property
        Private ReadOnly _sensorType As SensorType
        Public ReadOnly Property DeviceType As DeviceType
            Get
                Return _deviceType
            End Get
        End Property
        Private ReadOnly _deviceType As DeviceType
        Public ReadOnly Property SourceItemType As ItemType
            Get
                Return _sourceItemType
            End Get
        End Property
        Private ReadOnly _sourceItemType As ItemType
        ''' <summary>
        ''' The three values are stored exactly as passed, without any checks, and cannot change
        ''' after construction.
        ''' </summary>
        Public Sub New(ByVal sensorType As SensorType, ByVal deviceType As DeviceType, ByVal sourceItemType As ItemType)
            _sensorType = sensorType
            _deviceType = deviceType
            _sourceItemType = sourceItemType
        End Sub
    End Class
End Namespace
