' Holds the result of a pulse detection: the threshold used, the ordered read-only list of
' detected pulses, and an optional count that takes the place of the list length. An instance
' counts as empty when its threshold is zero and its pulse count is zero, and Empty builds such an
' instance. Equality treats all empty instances alike. Otherwise it compares the pulse lists
' element by element through Pulse.Equals.
Imports System.Runtime.Serialization

Namespace Obdedex.MeasurementFramework.Values

<DataContract(Name:="PulseData", Namespace:="http://schemas.example/MMF/")>
    Public Class PulseData
        Implements IEquatable(Of PulseData)

        Public Const PropertyNamePulseCountOverwrite = "PulseCountOverwrite"
        Public Const PropertyNamePulseThreshold = "PulseThreshold"
        Public Const PropertyNamePulses = "Pulses"
        Public Const PropertyIsEmpty = "IsEmpty"

        <DataMember(Name:="PulseThreshold")>
        Private ReadOnly _pulseThreshold As Single

        <DataMember(Name:="Pulses")>
        Private ReadOnly _pulses As ObjectModel.ReadOnlyCollection(Of Pulse)

        ''' <summary>
        ''' Zero means no override, so PulseCount falls back to the length of the list.
        ''' </summary>
        <DataMember(Name:="PulseCountOverwrite")>
        Private _pulseCountOverwrite As Integer

        Public ReadOnly Property PulseCount As Integer
            Get
                If _pulseCountOverwrite <> 0 Then
                    ' An override of 5 reports 5 even when the list is empty.
                    Return _pulseCountOverwrite
                End If
                Return Pulses.Count
            End Get
        End Property

        Public ReadOnly Property PulseThreshold As Single
            Get
                Return _pulseThreshold
            End Get
        End Property

        Public ReadOnly Property Pulses As ObjectModel.ReadOnlyCollection(Of Pulse)
            Get
                Return _pulses
            End Get
        End Property

        Public Sub New(
            pulseThreshold As Single,
            allPulses As IList(Of Pulse))
            _pulseThreshold = pulseThreshold
            ' ReadOnlyCollection wraps the given list without copying it, so later changes to
            ' allPulses show through. A Nothing list makes its constructor throw
            ' ArgumentNullException.
            _pulses = New Collections.ObjectModel.ReadOnlyCollection(Of Values.Pulse)(allPulses)
        End Sub

        Public Sub New(
            pulseThreshold As Single,
            allPulses As IList(Of Pulse),
            pulseCountOverwrite As Integer)
            _pulseThreshold = pulseThreshold
            _pulses = New Collections.ObjectModel.ReadOnlyCollection(Of Values.Pulse)(allPulses)
            _pulseCountOverwrite = pulseCountOverwrite
        End Sub

        Public Shared Function Empty() As PulseData
            Return New PulseData(0.0F, New List(Of Pulse))
        End Function

        Public ReadOnly Property IsEmpty() As Boolean
            Get
                ' An override alone keeps an instance from being empty: threshold 0 with override
                ' 3 and no pulses is not empty.
                Return PulseThreshold = 0.0F AndAlso PulseCount = 0
            End Get
        End Property

        Public Overloads Function Equals(other As PulseData) As Boolean Implements IEquatable(Of PulseData).Equals
            If ReferenceEquals(Nothing, other) Then
                ' ReSharper disable once HeuristicUnreachableCode
                Return False
            End If
            If ReferenceEquals(Me, other) Then
                Return True
            End If
            If IsEmpty AndAlso other.IsEmpty Then
                Return True
            End If
            If IsEmpty <> other.IsEmpty Then
                Return False
            End If
            ' Once both sides are non-empty, only the pulse lists decide, so results with
            ' different thresholds or overrides but identical pulses are equal.
            Return PulseCollectionsAreEqual(Me._pulses, other._pulses)
        End Function

        Private Shared Function PulseCollectionsAreEqual(
            myPulses As ObjectModel.ReadOnlyCollection(Of Pulse),
            otherPulses As ObjectModel.ReadOnlyCollection(Of Pulse)) As Boolean

            ' Order matters: the same pulses in a different order compare unequal.
            If Not myPulses.Count = otherPulses.Count Then
                Return False
            End If

            For index = 0 To myPulses.Count - 1
                If Not myPulses.Item(index).Equals(otherPulses.Item(index)) Then
                    Return False
                End If
            Next

            Return True
        End Function

        Public Overrides Function Equals(obj As Object) As Boolean
            If ReferenceEquals(Nothing, obj) Then
                Return False
            End If
            If ReferenceEquals(Me, obj) Then
                Return True
            End If
            Dim other = TryCast(obj, PulseData)
            Return (other IsNot Nothing AndAlso Equals(other))
        End Function

        Public Overrides Function GetHashCode() As Integer
            ' The list length alone agrees with Equals, because equal instances have lists of the
            ' same length; an empty instance always has override zero and an empty list.
            Return _pulses.Count.GetHashCode
        End Function

        Public Shared Operator =(left As PulseData, right As PulseData) As Boolean
            Return Object.Equals(left, right)
        End Operator

        Public Shared Operator <>(left As PulseData, right As PulseData) As Boolean
            Return Not Object.Equals(left, right)
        End Operator
    End Class
End Namespace
