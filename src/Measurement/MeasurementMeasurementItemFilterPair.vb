Namespace Obdedex.MeasurementFramework.Measurement
    ''' <summary>
    ''' Pairs a measurement with its item filter. Dispose disposes the filter but only drops the
    ''' reference to the measurement.
    ''' </summary>
    Public Class MeasurementMeasurementItemFilterPair
        Implements IDisposable


        Property Measurement As SingleMeasurement

        Property MeasurementItems As ObservedMeasurementItemCollectionFilter

#Region " IDisposable Support "

        Private _disposedValue As Boolean ' Dient zur Erkennung redundanter Aufrufe.

        ' IDisposable
        Protected Overridable Sub Dispose(disposing As Boolean)
            If Not _disposedValue Then
                If disposing Then
                    Measurement = Nothing
                    ' MeasurementItems must be set before Dispose(True) is called, since it is
                    ' dereferenced without a check.
                    Me.MeasurementItems.Dispose()
                    Me.MeasurementItems = Nothing
                End If
            End If
            _disposedValue = True
        End Sub


        ' Dieser Code wird von Visual Basic hinzugefügt, um das Dispose-Muster richtig zu implementieren.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Ändern Sie diesen Code nicht. Fügen Sie oben in Dispose(disposing As Boolean) Bereinigungscode ein.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region

    End Class
End Namespace
