' Event data that carries only the Guid of a rendering run, passed with RenderingFinished and
' RenderingCanceled.
Namespace Obdedex.MeasurementFramework.Formats
Public Class RenderingEventArgs
    Inherits EventArgs

    Public ReadOnly Property RenderingId() As Guid
        Get
            Return _renderingId
        End Get
    End Property

    Private ReadOnly _renderingId As Guid

    Public Sub New(renderingId As Guid)
        _renderingId = renderingId
    End Sub


End Class
End Namespace
