Imports System.Collections.ObjectModel
Imports System.Windows
Imports Obdedex.MeasurementFramework.Values

Namespace Obdedex.MeasurementFramework.Formats
    ''' <summary>
    ''' Turns one index range of a wave into pixel point lists, using the scale of a
    ''' <see cref="WaveGraphRenderer"/> that has already taken its render size. One instance is
    ''' used per render task; it only reads the wave and the renderer.
    ''' </summary>
    Public Class WaveRenderDataLoop
        Private ReadOnly _wave As WaveData
        Private ReadOnly _renderer As WaveGraphRenderer

        Public Sub New(wave As WaveData, renderer As WaveGraphRenderer)
            Me._wave = wave
            Me._renderer = renderer
        End Sub

        ''' <summary>
        ''' Renders the samples from StartIndex to StopIndex, both included, taking every
        ''' StepCounter-th sample (a step of 0 counts as 1); the sample at StopIndex is always
        ''' taken, so neighbouring ranges that share a boundary sample join up. Consecutive points
        ''' are connected while their connection can cross the view; where it cannot, or a point
        ''' is not valid, the line is split into a new list. A visible point without any visible
        ''' connection becomes a list of its own.
        ''' </summary>
        Public Function Render(indices As RenderIndices) As ListOfPointsCollection
            Dim result As New ListOfPointsCollection()
            Dim samples As Single() = Me._wave.Wave
            Dim stepWidth As Integer = Math.Max(1, indices.StepCounter)
            Dim current As New Collection(Of Point)
            Dim previous As Point
            Dim hasPrevious As Boolean = False
            Dim index As Integer = indices.StartIndex

            Do
                Dim p As New Point(Me._renderer.GetXPixelSpace(CLng(index), Me._wave.StartTime, Me._wave.SampleInterval),
                                   Me._renderer.GetYPixelSpace(samples(index)))

                If hasPrevious AndAlso Me._renderer.PointConnectionIntersectsViewWindow(previous, p) Then
                    If current.Count = 0 Then
                        current.Add(previous)
                    End If
                    current.Add(p)
                Else
                    current = CloseSegment(result, current, hasPrevious, previous)
                End If

                previous = p
                hasPrevious = True

                If index >= indices.StopIndex Then
                    Exit Do
                End If
                index = Math.Min(index + stepWidth, indices.StopIndex)
            Loop

            CloseSegment(result, current, hasPrevious, previous)
            Return result
        End Function

        ''' <summary>
        ''' Ends the current line: adds it to the result if it holds points, or else adds the
        ''' last point alone if it is valid and visible. Returns a new, empty line.
        ''' </summary>
        Private Function CloseSegment(result As ListOfPointsCollection, current As Collection(Of Point),
                                      hasLastPoint As Boolean, lastPoint As Point) As Collection(Of Point)
            If current.Count = 0 AndAlso hasLastPoint _
                    AndAlso WaveGraphRenderer.IsValidPoint(lastPoint) AndAlso Me._renderer.IsInViewWindow(lastPoint) Then
                current.Add(lastPoint)
            End If

            If current.Count > 0 Then
                result.Add(current)
                Return New Collection(Of Point)
            End If
            Return current
        End Function
    End Class
End Namespace
