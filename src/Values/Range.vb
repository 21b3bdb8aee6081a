' Stores an ordered pair of comparable values as an immutable range, checked at construction so
' that Min never exceeds Max. Equality, hashing and text output depend only on the two ends. The
' private fields are serialized as a data contract.
Imports System.Runtime.Serialization

Namespace Obdedex.MeasurementFramework.Values

<DataContract(Name:="Range", Namespace:="http://schemas.example/MMF/")>
    Public Class Range(Of T As {Structure, IComparable})
        Implements IEquatable(Of Range(Of T))

        <DataMember(Name:="Min")>
        Private ReadOnly _min As T

        <DataMember(Name:="Max")>
        Private ReadOnly _max As T

        Public Sub New(min As T, max As T)
            ' Equal ends are accepted, so 3 to 3 is valid, while 5 to 3 throws and reports the
            ' minimum as the actual value.
            If min.CompareTo(max) > 0 Then
                Throw New ArgumentOutOfRangeException("min", min, My.Resources.Strings.Range_New_MinValueMustNotBiggerThanMax)
            End If

            _min = min
            _max = max
        End Sub

        Public ReadOnly Property Min As T
            Get
                Return _min
            End Get
        End Property

        Public ReadOnly Property Max As T
            Get
                Return _max
            End Get
        End Property

        Public Overloads Function Equals(other As Range(Of T)) As Boolean Implements IEquatable(Of Range(Of T)).Equals
            If ReferenceEquals(Nothing, other) Then
                Return False
            End If
            If ReferenceEquals(Me, other) Then
                Return True
            End If
            ' Each end is compared with T's own Equals, so both ends must match exactly.
            Return Me._max.Equals(other._max) AndAlso Me._min.Equals(other._min)
        End Function

        Public Overrides Function Equals(obj As Object) As Boolean
            If ReferenceEquals(Nothing, obj) Then
                Return False
            End If
            If ReferenceEquals(Me, obj) Then
                Return True
            End If
            Dim other = TryCast(obj, Range(Of T))
            Return (other IsNot Nothing AndAlso Equals(other))
        End Function

        Public Overrides Function GetHashCode() As Integer
            ' The maximum's hash is multiplied by 397 as a Long and reduced by Mod before CInt, so
            ' the conversion cannot overflow. The result is then combined with the minimum's hash
            ' by Xor.
            Return CInt((_max.GetHashCode * 397L) Mod Integer.MaxValue) Xor _min.GetHashCode
        End Function

        Public Shared Operator =(left As Range(Of T), right As Range(Of T)) As Boolean
            Return Object.Equals(left, right)
        End Operator

        Public Shared Operator <>(left As Range(Of T), right As Range(Of T)) As Boolean
            Return Not Object.Equals(left, right)
        End Operator

        Public Overrides Function ToString() As String
            ' Uses the default text of each end, for example 1 to 5 for integers.
            Return String.Format("{0} to {1}", Min, Max)
        End Function
    End Class
End Namespace
