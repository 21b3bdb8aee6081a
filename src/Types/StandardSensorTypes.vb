' Holds standard sensor types as shared properties. Each one is built on its first read with a
' fixed Guid and a label from one shared LabelResourceManager, then cached and returned on later
' reads.
Namespace Obdedex.MeasurementFramework.Types
    Public NotInheritable Class StandardSensorTypes
        Private Sub New()
        End Sub

        Private Shared Labels As LabelResourceManager = New LabelResourceManager(GetType(LabelResourceManager))
        Private Shared _deviceInfo As SensorType
        Public Shared ReadOnly Property DeviceInfo As SensorType
            Get
                If _deviceInfo Is Nothing Then
                    _deviceInfo = New SensorType(New Guid("260457CA-9CCB-4829-AB9F-2EAE94877B38"), Labels.LabelResource("DeviceInfo"))
                End If

                Return _deviceInfo
            End Get
        End Property

        Private Shared _emptySensor As SensorType
        Public Shared ReadOnly Property EmptySensor As SensorType
            Get
                If _emptySensor Is Nothing Then
                    ' This Guid differs from the one in SensorType.Empty, so the two empty sensors
                    ' carry different Guids.
                    _emptySensor = New SensorType(New Guid("65D02686-18BE-4731-82B0-D2ABB93AF18B"), Labels.LabelResource("EmptySensor"))
                End If

                Return _emptySensor
            End Get
        End Property

    End Class

End Namespace
