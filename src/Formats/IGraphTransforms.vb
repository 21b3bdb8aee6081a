Namespace Obdedex.MeasurementFramework.Formats
    ''' <summary>
    ''' The visible part of a graph: its time and value range, the value range in normalized
    ''' units, and the operations that move or reset it.
    ''' </summary>
    Public Interface IGraphTransforms
        ''' <summary>
        ''' Gets the first visible time in seconds.
        ''' </summary>
        ReadOnly Property MinTime As Double

        ''' <summary>
        ''' Gets the last visible time in seconds.
        ''' </summary>
        ReadOnly Property MaxTime As Double

        ''' <summary>
        ''' Gets the lowest visible value.
        ''' </summary>
        ReadOnly Property MinValue As Double

        ''' <summary>
        ''' Gets the highest visible value.
        ''' </summary>
        ReadOnly Property MaxValue As Double

        ''' <summary>
        ''' Gets the highest visible value in normalized units.
        ''' </summary>
        ReadOnly Property NormalizedMaxValue As Integer

        ''' <summary>
        ''' Gets the lowest visible value in normalized units.
        ''' </summary>
        ReadOnly Property NormalizedMinValue As Integer

        ''' <summary>
        ''' Returns to the original, unzoomed view.
        ''' </summary>
        Sub Reset()

        ''' <summary>
        ''' Centers the view on the given time and value, keeping its size.
        ''' </summary>
        Sub SetViewPort(timeMidPoint As Double, valueMidPoint As Double)

        ''' <summary>
        ''' Centers the view on the given time, keeping its duration.
        ''' </summary>
        Sub SetViewPortTime(timeMidPoint As Double)

        ''' <summary>
        ''' Centers the view on the given normalized value, keeping its value span.
        ''' </summary>
        Sub SetViewPortNormalizedValue(normalizedValueMidPoint As Integer)
    End Interface
End Namespace
