' Carries a time window, MinTime to MaxTime, together with an Action(Of Integer) callback. All
' three are fixed in the constructor and exposed read-only.
Namespace Obdedex.MeasurementFramework.Formats
Friend Class NumberOfValuesInTimeFrameEventArgs

    ''' <summary>
    ''' Holds the number of measurements in the graph represented by the <see cref="FormatForGraphFormatter"/> 
    ''' </summary>
    Private ReadOnly _maxTime As Double, _callback As Action(Of Integer), _minTime As Double

    Public ReadOnly Property MaxTime As Double
        Get
            Return _maxTime
        End Get
    End Property

    Public ReadOnly Property Callback As Action(Of Integer)
        Get
            Return _callback
        End Get
    End Property

    Public ReadOnly Property MinTime As Double
        Get
            Return _minTime
        End Get
    End Property

    ''' <summary>
    ''' The values are stored as given, with no check that minTime is below maxTime or that a
    ''' callback was passed.
    ''' </summary>
    Public Sub New(minTime As Double, maxTime As Double, callback As Action(Of Integer))
        _minTime = minTime
        _maxTime = maxTime
        _callback = callback
    End Sub
End Class
End Namespace
