' Event data carrying the measurement that was saved in the background and the file name of its
' backup, both fixed at construction.
Imports Obdedex.MeasurementFramework.Measurement

Namespace Obdedex.MeasurementFramework.Session
Public Class BackgroundAutoSaveEventArgs
    Inherits EventArgs

    Public ReadOnly Property BackupFileName As String
        Get
            Return _fileName
        End Get
    End Property
    Private ReadOnly _fileName As String

    Public ReadOnly Property Measurement As SingleMeasurement
        Get
            Return _measurement
        End Get
    End Property
    Private ReadOnly _measurement As SingleMeasurement

    Public Sub New(measurement As SingleMeasurement, backupFileName As String)
        _fileName = backupFileName
        _measurement = measurement
    End Sub
End Class
End Namespace
