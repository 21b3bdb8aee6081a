' Carries a MeasurementHealth value to event handlers; the constructor sets it once, and
' afterwards it can only be read.
Namespace Obdedex.MeasurementFramework.Measurement
    Public Class MeasurementHealthChangedEventArgs
        Inherits EventArgs

        Private _newHealth As MeasurementHealth

        ReadOnly Property NewHealth As MeasurementHealth
            Get
                Return _newHealth
            End Get
        End Property

        Public Sub New(newHealth As MeasurementHealth)
            _newHealth = newHealth
        End Sub
    End Class
End Namespace
