' Holds a region of interest as an ordered time range and an ordered integer range of normalized
' values, built from two markers given in either order. NaN times and Int32.MinValue values mean
' unset, and ValuesAreSet is true only when none of the four holds its unset value.
Namespace Obdedex.MeasurementFramework.Formats
Public Class RoiPort

    Public Sub New()
        StartTime = Double.NaN
        EndTime = Double.NaN
        NormalizedMaxValue = Int32.MinValue
        NormalizedMinValue = Int32.MinValue
    End Sub

    Private Sub New(time1 As Double, time2 As Double, normalizedValue1 As Double, normalizedValue2 As Double)
        StartTime = Double.NaN
        EndTime = Double.NaN
        NormalizedMaxValue = Int32.MinValue
        NormalizedMinValue = Int32.MinValue

        SetTime(time1, time2)
        SetValue(normalizedValue1, normalizedValue2)
    End Sub

    Public Sub New(firstRoiMarker As LogicalRoiMarker, secondRoiMarker As LogicalRoiMarker)
        Me.New(firstRoiMarker.PositionInTimeAndNormalizedValue.X, secondRoiMarker.PositionInTimeAndNormalizedValue.X,
               firstRoiMarker.PositionInTimeAndNormalizedValue.Y, secondRoiMarker.PositionInTimeAndNormalizedValue.Y)
    End Sub

    ''' <summary>
    ''' When both times are real they are sorted, so 5 and 2 give StartTime 2 and EndTime 5. If
    ''' either is NaN, both are copied in the given order.
    ''' </summary>
    Private Sub SetTime(time1 As Double, time2 As Double)
        If Double.IsNaN(time1) OrElse Double.IsNaN(time2) Then
            StartTime = time1
            EndTime = time2
            Return
        End If
        StartTime = If(time1 > time2, time2, time1)
        EndTime = If(time1 < time2, time2, time1)
    End Sub

    ''' <summary>
    ''' If either value is NaN, value1 becomes the minimum and value2 the maximum without sorting,
    ''' with each NaN turned into Int32.MinValue. Otherwise the values are sorted and rounded by
    ''' CInt, which rounds halves to even: 2.5 becomes 2 and 3.5 becomes 4.
    ''' </summary>
    Private Sub SetValue(normalizedValue1 As Double, normalizedValue2 As Double)
        If Double.IsNaN(normalizedValue1) OrElse Double.IsNaN(normalizedValue2) Then
            NormalizedMaxValue = If(Double.IsNaN(normalizedValue2), Int32.MinValue, CInt(normalizedValue2))
            NormalizedMinValue = If(Double.IsNaN(normalizedValue1), Int32.MinValue, CInt(normalizedValue1))
            Return
        End If
        NormalizedMinValue = If(normalizedValue1 < normalizedValue2, CInt(normalizedValue1), CInt(normalizedValue2))
        NormalizedMaxValue = If(normalizedValue1 > normalizedValue2, CInt(normalizedValue1), CInt(normalizedValue2))
    End Sub

    ''' <summary>
    ''' A real value equal to Int32.MinValue also reads as unset here.
    ''' </summary>
    Public ReadOnly Property ValuesAreSet As Boolean
        Get
            Return Not Double.IsNaN(StartTime) AndAlso
                   Not Double.IsNaN(EndTime) AndAlso
                   Not NormalizedMaxValue = Int32.MinValue AndAlso
                   Not NormalizedMinValue = Int32.MinValue
        End Get
    End Property

    Public Sub Reset()
        StartTime = Double.NaN
        EndTime = Double.NaN
        NormalizedMaxValue = Int32.MinValue
        NormalizedMinValue = Int32.MinValue
    End Sub

    Public Property StartTime As Double

    Public Property EndTime As Double

    Public Property NormalizedMaxValue() As Int32
    Public Property NormalizedMinValue() As Int32
End Class
End Namespace
