' Pairs a measurement with an integer index, as plain data.
Imports Obdedex.MeasurementFramework.Measurement

Namespace Obdedex.MeasurementFramework.Session
  Public Class RemovedSingleMeasurement
    Public Property Index() As Integer
    Public Property MeasurementItem() As SingleMeasurement
  End Class
End Namespace
