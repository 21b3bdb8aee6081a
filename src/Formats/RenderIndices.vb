Namespace Obdedex.MeasurementFramework.Formats
    ''' <summary>
    ''' Class holds the indices to be processed for some list.
    ''' </summary>
    Public Class RenderIndices

        ''' <summary>
        ''' Gets the start index.
        ''' </summary>
        Public ReadOnly Property StartIndex As Integer
            Get
                Return Me._startIndex
            End Get
        End Property
        Private ReadOnly _startIndex As Integer

        ''' <summary>
        ''' Gets the index when to stop the search.
        ''' </summary>
        Public ReadOnly Property StopIndex As Integer
            Get
                Return Me._stopIndex
            End Get
        End Property
        Private ReadOnly _stopIndex As Integer

        ''' <summary>
        ''' Gets the number of data values which were skipped while creating the result.
        ''' The step counter variable ensures, that minimum one value per pixel is present.
        ''' So not values in the same pixel are drawn more than once.
        ''' </summary>
        Public ReadOnly Property StepCounter As Integer
            Get
                Return Me._stepCounter
            End Get
        End Property
        Private ReadOnly _stepCounter As Integer

        ''' <summary>
        ''' Creates a new instance of <see cref="RenderIndices"/>.
        ''' </summary>
        ''' <param name="startIndex">The start index to be used.</param>
        ''' <param name="stopIndex">An index where to stop; exclusive.</param>
        ''' <param name="stepCounter">Number of rendered values which are considered
        ''' to be rendered twice and therefore only one of them is considered.</param>
        Public Sub New(ByVal startIndex As Integer, ByVal stopIndex As Integer, ByVal stepCounter As Integer)
            ' Start equal to stop is allowed and means an empty range, since the stop index is
            ' exclusive.
            If startIndex > stopIndex Then
                Throw New ArgumentException(
                    String.Format(My.Resources.Strings.WaveRenderDataLoop_Render_StartIndexGreaterStopIndex, startIndex, stopIndex))
            End If

            ' A step counter of zero is accepted. Only negative counts are rejected.
            If stepCounter < 0 Then
                Throw New ArgumentException(My.Resources.Strings.WaveRenderDataLoop_Render_GreateOrEqualZero, NameOf(stepCounter))
            End If

            ' The indices are fixed at construction and cannot change afterwards. Nothing here
            ' checks them against the length of any list.
            Me._startIndex = startIndex
            Me._stopIndex = stopIndex
            Me._stepCounter = stepCounter
        End Sub
    End Class
End Namespace
