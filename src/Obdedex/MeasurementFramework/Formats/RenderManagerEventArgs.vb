Namespace Obdedex.MeasurementFramework.Obdedex.MeasurementFramework.Formats
    ''' <summary>
    ''' Event data tied to one render process through a Guid that is fixed at construction. The
    ''' state flags are set by the sender.
    ''' </summary>
    Friend Class RenderManagerEventArgs
        Inherits EventArgs

        Private ReadOnly _renderId As Guid
        ''' <summary>
        ''' Render has been completed and can be accessed
        ''' </summary>
        Public Property IsRendering As Boolean
        ''' <summary>
        ''' A rough preview of the render has been completed and can be accessed
        ''' </summary>
        Public Property IsPreviewRendering As Boolean
        ''' <summary>
        ''' Rendering process was cancelled
        ''' </summary>
        Public Property WasCanceled As Boolean
        ''' <summary>
        ''' Globally unique Identifer for this RenderProcess
        ''' </summary>
        Public ReadOnly Property RenderingId() As Guid
            Get
                Return _renderId
            End Get
        End Property

        Public Sub New(renderId As Guid)
            Me._renderId = renderId
        End Sub
    End Class
End Namespace
