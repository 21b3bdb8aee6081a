' Represents a mutable time interval given by a start and a stop in seconds and derives its
' duration from them. Each setter stores the new value and then raises PropertyChanged with the
' matching name constant. The constructor sets the fields directly and raises nothing. Equality
' and hashing use both ends exactly.
Imports System.ComponentModel
Imports System.Runtime.Serialization

Namespace Obdedex.MeasurementFramework.Values

<DataContract(Name:="TimeIntervalData", Namespace:="http://schemas.example/MMF/")>
    Public Class TimeIntervalData
        Implements Common.IPropertyChanged

        Public Const StartTimeInSecondsPropertyName = "StartTimeInSeconds"
        Public Const StopTimeInSecondsPropertyName = "StopTimeInSeconds"

        Public Event PropertyChanged As PropertyChangedEventHandler Implements Common.IPropertyChanged.PropertyChanged

        <DataMember(Name:="StartTimeInSeconds")>
        Private _startTimeInSeconds As Double

        <DataMember(Name:="StopTimeInSeconds")>
        Private _stopTimeInSeconds As Double

        Public Property StartTimeInSeconds As Double
            Get
                Return _startTimeInSeconds
            End Get
            Set(value As Double)
                _startTimeInSeconds = value
                ' The event is raised on every assignment, even when the value does not change;
                ' the same holds for StopTimeInSeconds.
                OnPropertyChanged(New PropertyChangedEventArgs(StartTimeInSecondsPropertyName))
            End Set
        End Property

        Public Property StopTimeInSeconds As Double
            Get
                Return _stopTimeInSeconds
            End Get
            Set(value As Double)
                _stopTimeInSeconds = value
                OnPropertyChanged(New PropertyChangedEventArgs(StopTimeInSecondsPropertyName))
            End Set
        End Property

        Public ReadOnly Property Duration As TimeSpan
            Get
                ' Stop minus start, so 1.5 to 4 gives 2.5 seconds, and a stop before the start
                ' gives a negative TimeSpan. TimeSpan.FromSeconds throws on NaN and on results
                ' outside TimeSpan's range.
                Return TimeSpan.FromSeconds(_stopTimeInSeconds - _startTimeInSeconds)
            End Get
        End Property

        Public Sub New(startTimeInSeconds As Double, stopTimeInSeconds As Double)
            Me._startTimeInSeconds = startTimeInSeconds
            Me._stopTimeInSeconds = stopTimeInSeconds
        End Sub

        Public Overrides Function Equals(obj As Object) As Boolean
            Dim other As TimeIntervalData = TryCast(obj, TimeIntervalData)
            If (other IsNot Nothing) Then
                ' Uses exact Double comparison, and TryCast lets a subclass instance with the same
                ' times match as well.
                Return (other.StartTimeInSeconds = StartTimeInSeconds) AndAlso
                    (other.StopTimeInSeconds = StopTimeInSeconds)
            End If
            Return False
        End Function

        Public Overrides Function GetHashCode() As Integer
            ' Swapping start and stop gives the same hash, since Xor is symmetric.
            Return StartTimeInSeconds.GetHashCode Xor StopTimeInSeconds.GetHashCode
        End Function

        Public Overrides Function ToString() As String
            ' Gives, for example, Interval: 1.5s - 4s, with both numbers in the current culture's
            ' default format.
            Return "Interval: " & _startTimeInSeconds.ToString & "s - " & _stopTimeInSeconds & "s"
        End Function

        ''' <summary>
        ''' Public, so code outside the class can also raise the event for this instance.
        ''' </summary>
        Public Sub OnPropertyChanged(e As System.ComponentModel.PropertyChangedEventArgs) Implements Common.IPropertyChanged.OnPropertyChanged
            RaiseEvent PropertyChanged(Me, e)
        End Sub
    End Class
End Namespace
