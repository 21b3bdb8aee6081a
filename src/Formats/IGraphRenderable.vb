Imports System.Windows

Namespace Obdedex.MeasurementFramework.Formats
    ''' <summary>
    ''' Something that is rendered into a framework element, possibly in the background.
    ''' </summary>
    Public Interface IGraphRenderable
        ''' <summary>
        ''' Gets or sets whether a rendering is in progress.
        ''' </summary>
        Property IsRendering As Boolean

        ''' <summary>
        ''' Gets or sets the element whose size the rendering fills.
        ''' </summary>
        Property RenderTarget As FrameworkElement
    End Interface
End Namespace
