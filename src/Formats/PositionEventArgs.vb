' Read-only event data holding one point, used to report a marker's computed drag position.
Imports System.Windows

Namespace Obdedex.MeasurementFramework.Formats
Public Class PositionEventArgs
    Inherits EventArgs
    Private ReadOnly _position As Point

    Public ReadOnly Property Position() As Point
        Get
            Return _position
        End Get
    End Property

    Public Sub New(ByVal position As Point)
        _position = position
    End Sub

End Class
End Namespace
