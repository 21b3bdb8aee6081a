' Base classes for algorithms whose result is derived from a pulse detection algorithm. The
' detector is given once at construction and shared through PulseDetection. It also decides
' CanCalculate, since the base forwards that call to it. A second layer fixes the result type to
' ValueOfDouble and accepts only finite positive values. It also supplies the helper that maps
' cut-wave pulse indices back onto a full wave.
Imports Obdedex.MeasurementFramework.Algorithms.Management
Imports Obdedex.MeasurementFramework.Values
Namespace Obdedex.MeasurementFramework.Algorithms
    Public MustInherit Class PulseDerivedResultAlgorithm(Of TResult As ValueBase)
        Inherits Algorithm(Of WaveTriggerWaveAndDoubleAlgorithmInput, TResult)
        Private ReadOnly _pulseDetection As Algorithm(Of WaveTriggerWaveAndDoubleAlgorithmInput, ValueOfPulse)
        Public ReadOnly Property PulseDetection As Algorithm(Of WaveTriggerWaveAndDoubleAlgorithmInput, ValueOfPulse)
            Get
                Return _pulseDetection
            End Get
        End Property
        Protected Sub New(ByVal pulseDetection As Algorithm(Of WaveTriggerWaveAndDoubleAlgorithmInput, ValueOfPulse))
            _pulseDetection = pulseDetection
        End Sub
        ''' <summary>
        ''' A derived result can be calculated exactly when its pulse detection can.
        ''' </summary>
        Protected Overrides Function CanCalculateInternal(ByVal input As WaveTriggerWaveAndDoubleAlgorithmInput) As Boolean
            Return _pulseDetection.CanCalculate(input)
        End Function
        ''' <summary>
        ''' At this level every result counts as valid; subclasses narrow this.
        ''' </summary>
        Protected Overrides Function IsValidResultInternal(ByVal value As TResult) As Boolean
            Return True
        End Function
    End Class

    Public MustInherit Class PulseDerivedResultAlgorithmOfValueOfDoubleWithPositivResultWithoutZero
        Inherits PulseDerivedResultAlgorithm(Of ValueOfDouble)
        Protected Sub New(ByVal pulseDetection As Algorithm(Of WaveTriggerWaveAndDoubleAlgorithmInput, ValueOfPulse))
            MyBase.New(pulseDetection)
        End Sub
        Protected Overrides Function IsValidResultInternal(ByVal value As ValueOfDouble) As Boolean
            ' Valid only when the data is not NaN, is above zero and is below Double.MaxValue.
            ' Zero, negative values and the maximum are rejected.
            Return (MyBase.IsValidResultInternal(value) _
                AndAlso (Not Double.IsNaN(value.Data) _
                         AndAlso (value.Data > 0) _
                         AndAlso (value.Data < Double.MaxValue)))
        End Function
        ''' <summary>
        ''' Pulse ranges index the trigger wave cut to the main signal interval. This is the index of
        ''' the interval's start in the given wave, computed as the detection cuts, clamped to 0.
        ''' </summary>
        Friend Shared Function GetIntervalStartIndex(ByVal wave As ValueOfWave, ByVal mainSignalInterval As ValueOfTimeInterval) As Integer
            Dim sampleInterval As Double = wave.Data.SampleInterval
            ' For example, an interval starting at 0.5 s, a wave starting at 0.1 s and a 0.001 s
            ' sample interval give 500 - 100 = 400. CInt rounds to the nearest integer.
            Dim startIndex As Integer = CInt((mainSignalInterval.Data.StartTimeInSeconds / sampleInterval) - (wave.Data.StartTime / sampleInterval))
            Return Math.Max(startIndex, 0)
        End Function
    End Class
End Namespace
