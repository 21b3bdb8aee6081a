' Stores evenly spaced samples as a Single array, together with a start time and a sample interval
' in seconds. Duration and EndTime are derived from these. MinValue and MaxValue are computed
' lazily and cached; the cache is reset to NaN whenever Wave is replaced and after data-contract
' deserialization. The Wave and SampleInterval setters raise PropertyChanged with the names
' defined below.
Imports System.Runtime.Serialization
Imports Obdedex.MeasurementFramework.Common
Imports System.ComponentModel


Namespace Obdedex.MeasurementFramework.Values

''' <summary>
''' WaveData contains a wave whose data points are evenly spaced.
''' </summary>
<DataContract([Namespace]:="http://ns.obdedex.de/MMF/")>
Public Class WaveData
    Inherits DataOverTime
    Implements IPropertyChanged

    Public Const WavePopertyName As String = "Wave"
    Public Const SampleIntervalPropertyName As String = "SampleInterval"

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    <DataMember(Name:="Wave")>
    Private _wave As Single()

    <DataMember(Name:="StartTime")>
    Private _startTime As Double

    <DataMember(Name:="SampleInterval")>
    Private _sampleInterval As Double '(Seconds)


    ' It is not necessary for maxValue or minValue to be serialized.
    ' They are lazy evaluated
    Private _minValue As Single

    ''' <summary>
    ''' NaN means not yet computed. Neither cache is a data member, so both are rebuilt after
    ''' deserialization.
    ''' </summary>
    Private _maxValue As Single

    Public Property Wave() As Single()
        Get
            Return _wave
        End Get
        Protected Set(value As Single())
            _wave = value
            ' Resetting both caches makes the next MinValue or MaxValue read rescan the new array.
            _minValue = Single.NaN
            _maxValue = Single.NaN
            OnPropertyChanged(New PropertyChangedEventArgs(WavePopertyName))
        End Set
    End Property

    Public Overrides ReadOnly Property StartTime() As Double
        Get
            Return _startTime
        End Get
    End Property


    Public Property SampleInterval() As Double
        Get
            Return _sampleInterval
        End Get
        Protected Set(value As Double)
            _sampleInterval = value
            OnPropertyChanged(New PropertyChangedEventArgs(SampleIntervalPropertyName))
        End Set
    End Property

    Public Overrides ReadOnly Property Duration() As Double
        Get
            ' Counts the gaps between samples. For example, 5 samples at 0.5 s give 0.5 × 4 = 2.0
            ' s, and a single sample gives 0.
            If _wave.Count = 0 Then
                Return 0
            Else
                Return _sampleInterval * (_wave.Count - 1)
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property EndTime() As Double
        Get
            ' This is the time of the last sample. For example, start 1.0 plus duration 2.0 gives
            ' 3.0.
            Return Duration + _startTime
        End Get
    End Property

    Public Overrides ReadOnly Property MaxValue() As Double
        Get
            ' The scan also reruns when the cached value is 0, so a wave whose maximum is 0 is
            ' rescanned on every read. An empty wave keeps NaN.
            If Single.IsNaN(_maxValue) OrElse _maxValue = 0 Then
                If _wave.Count <> 0 Then
                    _maxValue = _wave.Max()
                End If
            End If
            Return _maxValue
        End Get
    End Property

    Public Overrides ReadOnly Property MinValue() As Double
        Get
            If Single.IsNaN(_minValue) OrElse _minValue = 0 Then
                If _wave.Count <> 0 Then
                    _minValue = _wave.Min()
                End If
            End If
            Return _minValue
        End Get
    End Property

    Public Sub New(ByVal wave As Single(), ByVal startTime As Double, ByVal sampleInterval As Double)
        If Double.IsNaN(startTime) Then
            Throw New ArgumentException(My.Resources.Strings.WaveData_TheParameterHasToBeReal, NameOf(startTime))
        End If
        ' Only NaN is rejected here; infinite, zero and negative values pass.
        If Double.IsNaN(sampleInterval) Then
            Throw New ArgumentException(My.Resources.Strings.WaveData_TheParameterHasToBeReal, NameOf(sampleInterval))
        End If
        If wave Is Nothing Then Throw New ArgumentNullException(NameOf(wave))

        _startTime = startTime
        _sampleInterval = sampleInterval
        _wave = wave

        ' Sets both caches to NaN through the same path that deserialization uses.
        Init(Nothing)
    End Sub

    ''' <summary>
    ''' Data-contract deserialization skips the constructor, so this hook is what puts the caches
    ''' into the NaN state there.
    ''' </summary>
    <OnDeserialized()>
    Private Sub Init(ByVal context As StreamingContext)
        _minValue = Single.NaN
        _maxValue = Single.NaN
    End Sub

    Public Overrides Function Equals(obj As Object) As Boolean
        Dim waveData = TryCast(obj, WaveData)

        If waveData IsNot Nothing Then
            ' Start time and interval are compared exactly as doubles, and the samples are
            ' compared element by element in order.
            Return waveData.StartTime = StartTime AndAlso waveData.SampleInterval = SampleInterval AndAlso waveData.Wave.SequenceEqual(Me.Wave)
        Else
            Return False
        End If
    End Function

    Public Overrides Function GetHashCode() As Integer
        ' Only the sample count, start time and interval feed the hash, so equal waves always hash
        ' alike.
        Return Wave.Count.GetHashCode() Xor StartTime.GetHashCode() Xor SampleInterval.GetHashCode()
    End Function

    Public Sub OnPropertyChanged(ByVal e As PropertyChangedEventArgs) Implements IPropertyChanged.OnPropertyChanged
        RaiseEvent PropertyChanged(Me, e)
    End Sub
End Class
End Namespace
