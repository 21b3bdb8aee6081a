' Describes one detected pulse as three sample-index ranges (zero-to-zero, threshold-to-threshold
' and duration), the sample interval, and an optional maximum value within the zero-to-zero range.
' Each range can be read as indices or, through CalculateTime, as times found by multiplying both
' ends by the sample interval. Equality, hashing and ToString work on those time ranges rather
' than on the raw indices. All fields are read-only and are serialized as a data contract.
Imports System.Runtime.Serialization

Namespace Obdedex.MeasurementFramework.Values

<DataContract(Name:="Pulse", Namespace:="http://schemas.example/MMF/")>
    Public Class Pulse
        Implements IEquatable(Of Pulse)

        <DataMember(Name:="SampleInterval")>
        Private ReadOnly _sampleInterval As Double

        <DataMember(Name:="ZeroRange")>
        Private ReadOnly _zeroRange As IndexRange

        <DataMember(Name:="ThresholdRange")>
        Private ReadOnly _thresholdRange As IndexRange

        <DataMember(Name:="DurationRange")>
        Private ReadOnly _durationRange As IndexRange

        ''' <summary>
        ''' Double.MinValue marks an unknown maximum; the constructors that take no maximum store
        ''' this marker.
        ''' </summary>
        <DataMember(Name:="MaxValueInZeroToZeroRange")>
        Private ReadOnly _maxValueInZeroToZeroRange As Double

        Public ReadOnly Property ZeroRange As IndexRange
            Get
                Return _zeroRange
            End Get
        End Property

        Public ReadOnly Property ZeroRangeTime As Range(Of Double)
            Get
                Return CalculateTime(_zeroRange)
            End Get
        End Property

        Public ReadOnly Property ThresholdRange As IndexRange
            Get
                Return _thresholdRange
            End Get
        End Property

        Public ReadOnly Property ThresholdRangeTime As Range(Of Double)
            Get
                Return CalculateTime(_thresholdRange)
            End Get
        End Property

        Public ReadOnly Property DurationRange As IndexRange
            Get
                Return _durationRange
            End Get
        End Property

        Public ReadOnly Property DurationRangeTime As Range(Of Double)
            Get
                Return CalculateTime(_durationRange)
            End Get
        End Property

        Public ReadOnly Property MaxValueInZeroToZeroRange As Double
            Get
                Return _maxValueInZeroToZeroRange
            End Get
        End Property

        Public ReadOnly Property MaxValueInZeroToZeroRangeIsValid As Boolean
            Get
                ' Any stored maximum other than the Double.MinValue marker counts as valid,
                ' including negative values such as -5.
                Return _maxValueInZeroToZeroRange > Double.MinValue
            End Get
        End Property

        Public ReadOnly Property SampleInterval As Double
            Get
                Return _sampleInterval
            End Get
        End Property

        Public Sub New(
            startIndex As Integer,
            stopIndex As Integer,
            sampleInterval As Double)
            ' Uses one index span for all three ranges and marks the maximum as unknown.
            Me.New(startIndex, stopIndex, sampleInterval, Double.MinValue)
        End Sub

        Public Sub New(
            startIndex As Integer,
            stopIndex As Integer,
            sampleInterval As Double,
            maxValue As Double)
            ' Builds three separate IndexRange objects from the same start and stop, so a pulse
            ' from index 10 to 20 has identical zero, threshold and duration ranges.
            Me.New(New IndexRange(startIndex, stopIndex), New IndexRange(startIndex, stopIndex), New IndexRange(startIndex, stopIndex), sampleInterval, maxValue)
        End Sub

        Public Sub New(
            zeroToZeroIndex As IndexRange,
            thresholdToThresholdIndex As IndexRange,
            pulseDurationIndex As IndexRange,
            sampleInterval As Double)
            Me.New(zeroToZeroIndex, thresholdToThresholdIndex, pulseDurationIndex, sampleInterval, Double.MinValue)
        End Sub

        Public Sub New(
            zeroToZeroIndex As IndexRange,
            thresholdToThresholdIndex As IndexRange,
            pulseDurationIndex As IndexRange,
            sampleInterval As Double,
            maxValueInZeroToZeroRange As Double)

            _zeroRange = zeroToZeroIndex
            _thresholdRange = thresholdToThresholdIndex
            _durationRange = pulseDurationIndex
            _sampleInterval = sampleInterval
            _maxValueInZeroToZeroRange = maxValueInZeroToZeroRange
        End Sub

        Private Function CalculateTime(range As Range(Of Integer)) As Range(Of Double)
            ' Scales both ends by the sample interval, so indices 4 to 8 at 0.25 give 1 to 2. The
            ' Range constructor rejects a minimum above the maximum, so a negative sample interval
            ' over a span of more than one index reverses the order and throws here.
            Return New Range(Of Double)(range.Min * SampleInterval, range.Max * SampleInterval)
        End Function

        Public Overloads Function Equals(other As Pulse) As Boolean Implements IEquatable(Of Pulse).Equals
            If ReferenceEquals(Nothing, other) Then
                Return False
            End If
            If ReferenceEquals(Me, other) Then
                Return True
            End If
            ' Pulses compare by time, not by index, so indices 2 to 4 at interval 0.5 equal
            ' indices 4 to 8 at 0.25, because both give 1 to 2. The maximum is compared exactly,
            ' and the unknown marker equals only itself.
            Return ZeroRangeTime.Equals(other.ZeroRangeTime) AndAlso
                   ThresholdRangeTime.Equals(other.ThresholdRangeTime) AndAlso
                   DurationRangeTime.Equals(other.DurationRangeTime) AndAlso
                   MaxValueInZeroToZeroRange.Equals(other.MaxValueInZeroToZeroRange)
        End Function

        Public Overrides Function Equals(obj As Object) As Boolean
            If ReferenceEquals(Nothing, obj) Then
                Return False
            End If
            If ReferenceEquals(Me, obj) Then
                Return True
            End If
            ' TryCast also accepts subclasses of Pulse, and any other type yields False.
            Dim other = TryCast(obj, Pulse)
            Return (other IsNot Nothing AndAlso Equals(other))
        End Function

        Public Overrides Function GetHashCode() As Integer
            ' The product is taken as Long and reduced with Mod Integer.MaxValue, so CInt cannot
            ' overflow; a hash of 10 gives 3970. Leaving out the maximum value still agrees with
            ' Equals.
            Return CInt((ZeroRangeTime.GetHashCode * 397L) Mod Integer.MaxValue) Xor ThresholdRangeTime.GetHashCode Xor DurationRangeTime.GetHashCode
        End Function

        Public Shared Operator =(left As Pulse, right As Pulse) As Boolean
            ' Object.Equals makes two Nothing operands equal and a single Nothing operand unequal
            ' before Equals runs.
            Return Object.Equals(left, right)
        End Operator

        Public Shared Operator <>(left As Pulse, right As Pulse) As Boolean
            Return Not Object.Equals(left, right)
        End Operator

        Public Overrides Function ToString() As String
            ' Prints only the zero-to-zero range in fixed-point form with the culture's default
            ' number of decimals, commonly two, so 1 to 2.5 gives (1.00 s to 2.50 s).
            Return String.Format("({0:f} s to {1:f} s)", Me.ZeroRangeTime.Min, Me.ZeroRangeTime.Max)
        End Function
    End Class
End Namespace
