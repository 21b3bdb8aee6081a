' Event data that carries the DeviceState a device has moved to; the state is fixed when the
' object is constructed.
Namespace Obdedex.MeasurementFramework.Device
    Public Class DeviceStateChangedEventArgs
        Inherits EventArgs

        Public Sub New(ByVal newState As DeviceState)
            Me._newState = newState
        End Sub

        Private ReadOnly _newState As DeviceState

        Public ReadOnly Property NewState() As DeviceState
            Get
                Return Me._newState
            End Get
        End Property

        ''' <summary>
        ''' Marked obsolete; it holds no text of its own and only returns NewState.ToString().
        ''' </summary>
        <Obsolete("Returns the string representation of 'NewState'.")>
        Public ReadOnly Property Message() As String
            Get
                Return Me.NewState.ToString()
            End Get
        End Property

    End Class
End Namespace
