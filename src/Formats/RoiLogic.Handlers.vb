Namespace Obdedex.MeasurementFramework.Formats
Partial Friend Class RoiLogic

    ''' <summary>
    ''' Set markers follow every redraw of the rendered waves (zoom, move, reset). Nothing, as
    ''' the old value of the first change, is ignored.
    ''' </summary>
    Private Sub AddRenderedWavesEventHandler(waves As FormattedMeasurementItemCollectionForGraphRepresentation)
        If waves Is Nothing Then Return
        AddHandler waves.RedrawNeeded, AddressOf OnRedrawNeeded
    End Sub

    Private Sub RemoveRenderedWavesEventHandler(waves As FormattedMeasurementItemCollectionForGraphRepresentation)
        If waves Is Nothing Then Return
        RemoveHandler waves.RedrawNeeded, AddressOf OnRedrawNeeded
    End Sub

    ''' <summary>
    ''' Takes every handler off the scroll viewer and the rendered waves, so neither keeps this
    ''' instance alive, and disposes the value collections. A second call does nothing.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If _isDisposed Then Return

        If disposing Then
            RemoveHandler _scrollViewer.RenderedWavesChanged, AddressOf OnRenderedWavesChanged
            RemoveHandler _scrollViewer.SizeChanged, AddressOf OnSizeChanged
            RemoveHandler _scrollViewer.Loaded, AddressOf OnLoaded
            RemoveHandler _scrollViewer.CurrentMeasurementChanged, AddressOf OnCurrentMeasurementChanged
            RemoveRenderedWavesEventHandler(_scrollViewer.RenderedWaves)

            _roiValues.Dispose()
        End If

        _isDisposed = True
    End Sub

End Class
End Namespace
