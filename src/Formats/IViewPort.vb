Namespace Obdedex.MeasurementFramework.Formats
    ''' <summary>
    ''' A view port that announces each change of its visible range, so that graphs drawn for it
    ''' can be rendered again.
    ''' </summary>
    Public Interface IViewPort
        Inherits IGraphTransforms

        ''' <summary>
        ''' Occurs after the visible range has changed.
        ''' </summary>
        Event ViewPortChanged As EventHandler
    End Interface
End Namespace
