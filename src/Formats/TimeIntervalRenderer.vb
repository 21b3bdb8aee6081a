Imports System.Collections.ObjectModel
Imports System.Windows
Imports Obdedex.MeasurementFramework.Values

Namespace Obdedex.MeasurementFramework.Formats
    ''' <summary>
    ''' Renders a time interval as a band over the full height of the render target.
    ''' </summary>
    Public Class TimeIntervalRenderer
        Inherits Rendering.GraphRenderer(Of TimeIntervalData)

        Public Sub New(viewPort As IViewPort)
            MyBase.New(viewPort)
        End Sub

        ''' <summary>
        ''' Returns one figure with two corner points: the start time at the top and the stop time
        ''' at the bottom of the render target. No data gives an empty collection.
        ''' </summary>
        Public Overrides Function RenderData(renderTargetSize As Size, data As TimeIntervalData) As ListOfPointsCollection
            Dim result As ListOfPointsCollection = MyBase.RenderData(renderTargetSize, data)
            If data Is Nothing Then
                Return result
            End If

            Dim corners As New Collection(Of Point) From {
                New Point(GetXPixelSpace(data.StartTimeInSeconds), 0),
                New Point(GetXPixelSpace(data.StopTimeInSeconds), Me.Size.Height)
            }
            result.Add(corners)
            Return result
        End Function
    End Class
End Namespace
