Imports System.Windows

Namespace Obdedex.MeasurementFramework.Formats.Rendering
    ''' <summary>
    ''' Base of the renderers that turn data into point lists in the pixel space of a render
    ''' target. The visible range comes from the view port; RenderData takes the target size and
    ''' derives the scale factors from it.
    ''' X grows with time from MinTime; Y grows downwards from MaxValue.
    ''' </summary>
    ''' <typeparam name="T">The type of the data rendered.</typeparam>
    Public MustInherit Class GraphRenderer(Of T)
        Private ReadOnly _viewPort As IViewPort
        Private _renderFactors As New GraphRenderFactors(New Size(0, 0), 0, 0)

        ''' <summary>
        ''' Creates a renderer for the given view port.
        ''' </summary>
        Protected Sub New(viewPort As IViewPort)
            Me._viewPort = viewPort
        End Sub

        ''' <summary>
        ''' Gets the view port that defines the visible time and value range.
        ''' </summary>
        Public ReadOnly Property ViewPort As IViewPort
            Get
                Return Me._viewPort
            End Get
        End Property

        ''' <summary>
        ''' Gets the size of the render target given to the last RenderData call.
        ''' </summary>
        Public ReadOnly Property Size As Size
            Get
                Return Me._renderFactors.ScreenSize
            End Get
        End Property

        ''' <summary>
        ''' Gets the scale factors of the last RenderData call.
        ''' </summary>
        Public ReadOnly Property RenderFactors As GraphRenderFactors
            Get
                Return Me._renderFactors
            End Get
        End Property

        ''' <summary>
        ''' Takes the size of the render target and computes the scale factors from it and the
        ''' current view port. A view port without time or value extent gives a factor of 0 on
        ''' that axis. Subclasses call this first and return their points; the base returns an
        ''' empty collection.
        ''' </summary>
        Public Overridable Function RenderData(renderTargetSize As Size, data As T) As ListOfPointsCollection
            Dim timeSpan As Double = Me._viewPort.MaxTime - Me._viewPort.MinTime
            Dim valueSpan As Double = Me._viewPort.MaxValue - Me._viewPort.MinValue
            Me._renderFactors = New GraphRenderFactors(renderTargetSize,
                                                       GetFactor(renderTargetSize.Width, timeSpan),
                                                       GetFactor(renderTargetSize.Height, valueSpan))
            Return New ListOfPointsCollection()
        End Function

        Private Shared Function GetFactor(pixels As Double, span As Double) As Double
            If span <= 0 Then
                Return 0
            End If
            Return pixels / span
        End Function

        ''' <summary>
        ''' Gets the horizontal pixel of a time: (time − MinTime) · PixelXPerTime.
        ''' </summary>
        Public Function GetXPixelSpace(time As Double) As Double
            Return (time - Me._viewPort.MinTime) * Me._renderFactors.PixelXPerTime
        End Function

        ''' <summary>
        ''' Gets the vertical pixel of a value: (MaxValue − value) · PixelYPerDisplayUnit, so the
        ''' maximum lies at the top.
        ''' </summary>
        Public Function GetYPixelSpace(value As Double) As Double
            Return (Me._viewPort.MaxValue - value) * Me._renderFactors.PixelYPerDisplayUnit
        End Function

        ''' <summary>
        ''' The scale of one rendering: the target size and the pixels per second and per value
        ''' unit.
        ''' </summary>
        Public NotInheritable Class GraphRenderFactors
            Private ReadOnly _screenSize As Size
            Private ReadOnly _pixelXPerTime As Double
            Private ReadOnly _pixelYPerDisplayUnit As Double

            Public Sub New(screenSize As Size, pixelXPerTime As Double, pixelYPerDisplayUnit As Double)
                Me._screenSize = screenSize
                Me._pixelXPerTime = pixelXPerTime
                Me._pixelYPerDisplayUnit = pixelYPerDisplayUnit
            End Sub

            ''' <summary>
            ''' Gets the size of the render target.
            ''' </summary>
            Public ReadOnly Property ScreenSize As Size
                Get
                    Return Me._screenSize
                End Get
            End Property

            ''' <summary>
            ''' Gets the horizontal pixels per second.
            ''' </summary>
            Public ReadOnly Property PixelXPerTime As Double
                Get
                    Return Me._pixelXPerTime
                End Get
            End Property

            ''' <summary>
            ''' Gets the vertical pixels per value unit.
            ''' </summary>
            Public ReadOnly Property PixelYPerDisplayUnit As Double
                Get
                    Return Me._pixelYPerDisplayUnit
                End Get
            End Property
        End Class
    End Class
End Namespace
