Namespace Obdedex.MeasurementFramework.Formats.Rendering

''' <summary>
''' A class responsible for calculating ranges and coordinates.
''' </summary>
Public Class DipNormalizer
    Private _globalViewPortData As GlobalViewPortData

    ''' <summary>
    '''     Creates an instance of the <see cref="DipNormalizer"/> class.
    ''' </summary>
    Public Sub New(globalViewPortData As GlobalViewPortData)
        _globalViewPortData = globalViewPortData
    End Sub

    ''' <summary>
    '''     Transform the graph's device-independent-pixel to the normalized value (value on a graduated scale).
    ''' </summary>
    ''' <param name="deviceIndependentPixel">The vertical coordinate value in device-independent pixels.</param>
    ''' <param name="actualHeight">The actualHeight of the control.</param>
    ''' <returns>The value in the graduated scale.</returns>
    Public Function GetNormalizedValue(deviceIndependentPixel As Double, actualHeight As Double) As Integer
        Dim valueFactor As Double = CalculateValueFactor(actualHeight)
        Dim distanceFromMinimum As Double = deviceIndependentPixel / valueFactor
        ' The vertical axis is inverted, so pixel 0 maps to NormalizedValueMax. With min 0, max
        ' 100 and height 200 the factor is 2, and pixel 50 gives 100 - 25 = 75. CInt rounds, with
        ' .5 going to the even number.
        Return CInt(_globalViewPortData.NormalizedValueMax - distanceFromMinimum)
    End Function

    Private Function CalculateValueFactor(actualHeight As Double) As Double
        Dim valueFactor As Double
        With _globalViewPortData
            ' When min equals max, a factor of 1 avoids dividing by zero, giving one pixel per
            ' unit.
            If .NormalizedValueMin = .NormalizedValueMax Then
                valueFactor = 1
            Else
                valueFactor = actualHeight / (.NormalizedValueMax - .NormalizedValueMin)
            End If
        End With
        Return valueFactor
    End Function

    ''' <summary>
    '''     Transform the normalized value range (height on a graduated scale) to vertical range in device-independent pixels.
    ''' </summary>
    ''' <param name="actualHeight">The height of the control.</param>
    ''' <param name="deviceIndependentPixelRange">The vertical range in the graph in DIP.</param>
    ''' <returns>The value range in the graduated scale.</returns>
    Public Function GetNormalizedValueRange(deviceIndependentPixelRange As Double, actualHeight As Double) As Integer
        Dim valueFactor As Double = CalculateValueFactor(actualHeight)
        Dim distanceFromMinimum As Double = deviceIndependentPixelRange / valueFactor
        ' A range has no offset and no inversion. With factor 2, a range of 30 px gives 15.
        Return CInt(distanceFromMinimum)
    End Function

    ''' <summary>
    ''' Transforms the normalized value to device-independent-pixel.
    ''' </summary>
    ''' <param name="normalizedValue">The normalized value (graduated number).</param>
    ''' <param name="actualHeight">The total height of the graph.</param>
    ''' <returns>The vertical position in the graph in DIP which matches the given value.</returns>
    Public Function GetDeviceIndependentPixelForValue(normalizedValue As Integer, actualHeight As Double) As Double
        Dim valueFactor As Double = CalculateValueFactor(actualHeight)
        ' This is the inverse of GetNormalizedValue. With min 0, max 100 and height 200, value 75
        ' gives (100 - 75) * 2 = 50.
        Dim deviceIndependentPixel As Double = (-normalizedValue + _globalViewPortData.NormalizedValueMax) * valueFactor
        Return deviceIndependentPixel
    End Function

    ''' <summary>
    '''  Transforms the normalized value range to device-independent-pixel range.
    ''' </summary>
    ''' <param name="normalizedValueRange">The normalized value range (graduated number range).</param>
    ''' <param name="actualHeight">The total height of the graph.</param>
    ''' <returns>The vertical range in the graph in DIP which matches the given value range.</returns>
    Public Function GetDeviceIndependentPixelRangeForValueRange(normalizedValueRange As Integer, actualHeight As Double) As Double
        Dim valueFactor As Double = CalculateValueFactor(actualHeight)
        Dim deviceIndependentPixel As Double = normalizedValueRange * valueFactor
        Return deviceIndependentPixel
    End Function

    ''' <summary>
    ''' Transform the graph's device independent pixel to the time coordinate. 
    ''' </summary>
    ''' <param name="deviceIndependentPixel">The horizontal coordinate value in DIP.</param>
    ''' <param name="actualWidth">The actualWidth of the control.</param>
    ''' <returns>The time in seconds.</returns>
    Public Function GetTimePoint(deviceIndependentPixel As Double, actualWidth As Double) As Double
        Dim timeFactor As Double = CalculateTimeFactor(actualWidth)
        ' A zero factor (no time extent) maps every pixel to MinTime.
        Dim distanceFromMinimum As Double = If(timeFactor = 0, 0, deviceIndependentPixel / timeFactor)
        ' With MinTime 10, MaxTime 20 and width 500, the factor is 50 px/s. Pixel 125 then gives
        ' 2.5 + 10 = 12.5 s.
        Return distanceFromMinimum + _globalViewPortData.MinTime
    End Function

    Private Function CalculateTimeFactor(actualWidth As Double) As Double
        Dim timeFactor As Double
        With _globalViewPortData
            If .MaxTime = .MinTime Then
                ' A zero factor makes both time-to-pixel conversions return 0 for every input.
                timeFactor = 0
            Else
                timeFactor = actualWidth / (.MaxTime - .MinTime)
            End If
        End With
        Return timeFactor
    End Function

    ''' <summary>
    ''' Transform the  duration to the horizontal device independent pixel range. 
    ''' </summary>
    ''' <param name="timeRange">The time range in seconds.</param>
    ''' <param name="actualWidth">The actualWidth of the control.</param>
    ''' <returns>The graph's horizontal coordinate range.</returns>
    Public Function GetDeviceIndependentPixelRangeForTimeRange(timeRange As Double, actualWidth As Double) As Double
        'calculate the time to pixel ratio
        Dim timeFactor = CalculateTimeFactor(actualWidth)

        ' With 50 px/s, a 2 s range gives 100 px.
        Dim deviceIndependentPixelRange As Double = timeRange * timeFactor
        Return deviceIndependentPixelRange
    End Function

    ''' <summary>
    ''' Transform the  graph's date time offset to the horizontal device independent pixel. 
    ''' </summary>
    ''' <param name="time"> The graph's time.</param>
    ''' <param name="actualWidth">The actualWidth of the control.</param>
    ''' <returns>The graph's horizontal coordinate.</returns>
    Public Function GetDeviceIndependentPixelForTime(time As Double, actualWidth As Double) As Double
        'calculate the time to pixel ratio
        Dim timeFactor = CalculateTimeFactor(actualWidth)

        'Calculate the distance from the minimum time
        Dim distanceFromMinimum As Double = (time - _globalViewPortData.MinTime) * timeFactor
        ' There is no clamping. Times before MinTime give negative pixels, and times after MaxTime
        ' give pixels beyond actualWidth.
        Return distanceFromMinimum
    End Function
End Class
End Namespace
