' Thins a polyline in place by removing interior points that lie on a straight run between their
' neighbours. One forward pass through ExaminePoints tracks the start of the current run and the
' previous point. When the previous point is collinear with that start and the current point, its
' index is recorded. DeletePoints removes the recorded indices only after the pass, so the indices
' stay valid while scanning.
Imports System.Collections.ObjectModel
Imports System.Windows
Namespace Obdedex.MeasurementFramework.Formats

Public Class LinePointsOptimization
    ''' <summary>
    ''' The caller's collection: points are removed from it directly, not from a copy.
    ''' </summary>
    Private ReadOnly _pointList As Collection(Of Point)

    ''' <summary>
    ''' Running total of removed points, summed over every call to OptimizeLine.
    ''' </summary>
    Private _debugCounterPoints As Integer

    Public ReadOnly Property DebugCounterPoints As Integer
        Get
            Return _debugCounterPoints
        End Get
    End Property

    Public Sub New(pointList As Collection(Of Point))
        If pointList Is Nothing Then
            Throw New ArgumentNullException("pointList")
        End If
        _pointList = pointList
    End Sub

    Public Sub OptimizeLine()

        LineOptimizing()

    End Sub

    Private Sub LineOptimizing()
        Dim startPoint As Point
        Dim lastPoint As Point
        Dim pointsToDeleteAtIndex As New List(Of Integer)
        Dim cursorPositionOfLastPoint As Integer = Integer.MinValue
        ' Both tracked points begin as the NaN marker, which ExaminePoints checks with
        ' IsValidPoint before a run exists.
        startPoint = GetUndefinedPoint()
        lastPoint = GetUndefinedPoint()
        For index As Integer = 0 To _pointList.Count - 1 Step 1
            ExaminePoints(startPoint, lastPoint, pointsToDeleteAtIndex, cursorPositionOfLastPoint, index)
        Next
        DeletePoints(pointsToDeleteAtIndex)

    End Sub

    Private Sub ExaminePoints(ByRef startPoint As Point, ByRef lastPoint As Point, pointsToDeleteAtIndex As List(Of Integer), ByRef cursorPositionOfLastPoint As Integer, currentIndex As Integer)
        Dim currentPoint As Point = _pointList(currentIndex)
        If WaveGraphRenderer.IsValidPoint(startPoint) Then
            ' Repeated points are never tested or removed; they only advance lastPoint and its
            ' index.
            If WaveGraphRenderer.IsValidPoint(lastPoint) AndAlso Not lastPoint = startPoint AndAlso Not lastPoint = currentPoint AndAlso Not currentPoint = startPoint Then
                If IsOnSingleLine(startPoint, lastPoint, currentPoint) Then
                    pointsToDeleteAtIndex.Add(cursorPositionOfLastPoint)
                Else
                    ' A bend starts a new run at the current point.
                    startPoint = currentPoint
                End If
            End If
        Else
            startPoint = currentPoint
        End If
        cursorPositionOfLastPoint = currentIndex
        lastPoint = currentPoint
    End Sub

    Private Sub DeletePoints(pointsToDeleteAtIndex As List(Of Integer))
        If pointsToDeleteAtIndex.Count > 0 Then
            pointsToDeleteAtIndex.Sort()

            ' Removing from the highest index down keeps the pending lower indices from shifting.
            For index As Integer = pointsToDeleteAtIndex.Count - 1 To 0 Step -1
                _pointList.RemoveAt(pointsToDeleteAtIndex(index))
            Next
            _debugCounterPoints += pointsToDeleteAtIndex.Count
        End If
    End Sub

    Private Shared Function GetUndefinedPoint() As Point
        Return New Point With {
            .X = Double.NaN,
            .Y = Double.NaN
        }
    End Function

    Private Shared Function IsOnSingleLine(p1 As Point, p2 As Point, p3 As Point) As Boolean
        If p1.Y = p2.Y And p1.Y = p3.Y Then
            Return True
        ElseIf Math.Abs(p1.X * p2.Y + p1.Y * p3.X + p2.X * p3.Y - p2.Y * p3.X - p1.X * p3.Y - p1.Y * p2.X) <= 0.002 Then
            Return True
        End If
        Return False
    End Function

End Class
End Namespace
