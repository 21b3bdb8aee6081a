' Event data for FileHandlingFinished. It carries either the failure as an AggregateException or
' the resulting session. Each constructor sets only one of the two, so the other property stays
' Nothing.
Namespace Obdedex.MeasurementFramework.Session
    Public Class SessionFileHandlingEventArgs
        Inherits EventArgs

        Private ReadOnly _exception As AggregateException
        Private ReadOnly _session As MeasurementSession

        Public ReadOnly Property Exception As AggregateException
            Get
                Return _exception
            End Get
        End Property

        Public ReadOnly Property Session As MeasurementSession
            Get
                Return _session
            End Get
        End Property

        Public Sub New(exception As AggregateException)
            _exception = exception
        End Sub

        Public Sub New(measurementSession As MeasurementSession)
            _session = measurementSession
        End Sub
    End Class
End Namespace
