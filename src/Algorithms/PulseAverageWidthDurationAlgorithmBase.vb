' Averages a per-pulse time range, such as width or duration, over the detected pulses. Derived
' classes choose the range with GetParameter and how many sample intervals to add to each length
' with GetShiftCount. CalculateInternal runs detection and passes the pulse list to
' CalculateAverageWidth. When there are at least three pulses, the first and last are left out
' before averaging. The result is in seconds.
Imports Obdedex.MeasurementFramework.Algorithms.Management
Imports Obdedex.MeasurementFramework.Units
Imports Obdedex.MeasurementFramework.Values

Namespace Obdedex.MeasurementFramework.Algorithms
    Public MustInherit Class PulseAverageWidthDurationAlgorithmBase
        Inherits PulseDerivedResultAlgorithmOfValueOfDoubleWithPositivResultWithoutZero
        ''' <summary>
        ''' The edge pulses are dropped from this pulse count upward.
        ''' </summary>
        Private Const SuppressFirstAndLastPulseCountThreshold As Integer = 3
        Protected MustOverride Function GetParameter(ByVal pulse As Pulse) As Range(Of Double)
        Protected MustOverride Function GetShiftCount() As Integer
        Public Sub New(ByVal pulseDetection As PulseDetectionBase)
            MyBase.New(pulseDetection)
        End Sub
        Protected Overrides Function CalculateInternal(ByVal input As WaveTriggerWaveAndDoubleAlgorithmInput) As ValueOfDouble
            Dim result As ValueOfDouble
            Dim valueOfPulses As ValueOfPulse = PulseDetection.Calculate(input)
            ' An empty pulse list also yields NaN with one significant digit rather than an
            ' average.
            If (PulseDetection.IsValidResult(valueOfPulses) AndAlso (valueOfPulses.Data.Pulses.Count > 0)) Then
                Dim averageWidth As Double = CalculateAverageWidth(valueOfPulses.Data.Pulses)
                result = New ValueOfDouble(averageWidth, input.Number.SignificantDigits, GetResultUnit(input))
            Else
                result = New ValueOfDouble(Double.NaN, 1, GetResultUnit(input))
            End If
            Return result
        End Function
        ''' <summary>
        ''' Each kept pulse adds (Max - Min) plus the shift. For example, four pulses of 1, 2, 3 and
        ''' 4 ms with a 0.1 ms sample interval and shift count 1 keep indices 1..2, giving (2.1 +
        ''' 3.1) / 2 = 2.6 ms. Empty or Nothing input returns 0.0.
        ''' </summary>
        Friend Function CalculateAverageWidth(ByVal input As IEnumerable(Of Pulse)) As Double
            If ((input Is Nothing) _
                OrElse (input.Count = 0)) Then
                Return 0.0
            End If
            Dim startStopIndex As IndexRange = GetStartStopIndex(input)
            Dim average As Double
            ' The shift uses the sample interval of the first kept pulse and is applied to every
            ' pulse.
            Dim shift As Double = (input(startStopIndex.Min).SampleInterval * GetShiftCount())
            For index = startStopIndex.Min To startStopIndex.Max
                Dim currentPulse = input(index)
                Dim range = GetParameter(currentPulse)
                average += (range.Max - range.Min) + shift
            Next
            ' Divides by the inclusive count of kept pulses.
            average /= ((startStopIndex.Max + 1) - startStopIndex.Min)
            Return average
        End Function
        Private Shared Function GetStartStopIndex(ByVal input As IEnumerable(Of Pulse)) As IndexRange
            ' With one or two pulses, all of them are kept. With three or more, the range narrows
            ' to 1..Count-2.
            Dim startStopIndex As New IndexRange(0, input.Count - 1)
            If (input.Count >= SuppressFirstAndLastPulseCountThreshold) Then
                startStopIndex = New IndexRange(1, startStopIndex.Max - 1)
            End If
            Return startStopIndex
        End Function
        Protected Overrides Function GetResultUnitInternal(ByVal input As WaveTriggerWaveAndDoubleAlgorithmInput) As AtomUnit
            Return StandardUnits.Second
        End Function
    End Class
End Namespace
