Namespace Obdedex.MeasurementFramework.Device
    ''' <summary>
    ''' Provides the additional information of the Device.ConnectionChanged-Event.
    ''' </summary>
    Public Class DeviceConnectionStateChangedEventArgs
        Inherits EventArgs

        ''' <summary>
        ''' Creates a new instance of the DeviceConnectionSTateChangedEventArgs class.
        ''' </summary>
        ''' <param name="connectionIsOpen"> This value should be true, if the connection is open, otherwise false.</param>
        Public Sub New(ByVal connectionIsOpen As Boolean)
            Me.newStateIsConnected = connectionIsOpen
        End Sub

        ''' <summary>
        ''' The state is fixed at construction and cannot change, so every handler of one event
        ''' reads the same value.
        ''' </summary>
        Public ReadOnly Property ConnectionIsOpen() As Boolean
            Get
                Return Me.newStateIsConnected
            End Get
        End Property

        Private ReadOnly newStateIsConnected As Boolean
    End Class
End Namespace
