Imports System.Runtime.Serialization

Namespace Obdedex.MeasurementFramework.Values
    ''' <summary>
    ''' Identifying ID Type for measurement results
    ''' </summary>
    <DataContract(Name:="MeasurementId", Namespace:="http://ns.vendor.example/MMF/")>
    Public Class MeasurementId
        Implements IEquatable(Of MeasurementId)

        ''' <summary>
        ''' The actual id value
        ''' </summary>
        <DataMember(Name:="Id")>
        Private ReadOnly _id As Guid

        ''' <summary>
        ''' The actual id value, read only
        ''' </summary>
        Public ReadOnly Property Id As Guid
            Get
                Return _id
            End Get
        End Property

        ''' <summary>
        ''' Ctor
        ''' </summary>
        ''' <param name="id">The id value</param>
        Public Sub New(ByVal id As Guid)
            ' Any Guid is accepted as given.
            _id = id
        End Sub

        ''' <summary>
        ''' Checks equality of another object to the instance's id value
        ''' </summary>
        ''' <param name="other">the other MeasurementId</param>
        ''' <returns>true if the guids are identical</returns>
        Public Overloads Function Equals(ByVal other As MeasurementId) As Boolean Implements IEquatable(Of MeasurementId).Equals
            ' Nothing never equals an instance, and the same reference always does.
            If Object.ReferenceEquals(Nothing, other) Then Return False
            If Object.ReferenceEquals(Me, other) Then Return True
            ' Equality rests on the Guid value alone.
            Return Me._id.Equals(other._id)
        End Function


        ''' <summary>
        ''' Checks equality of another object
        ''' </summary>
        ''' <param name="obj">The other object</param>
        ''' <returns>true if the other object is identical</returns>
        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            If Object.ReferenceEquals(Nothing, obj) Then Return False
            If Object.ReferenceEquals(Me, obj) Then Return True
            ' The types must match exactly, so a derived instance never equals a base instance.
            If obj.GetType() IsNot Me.GetType() Then Return False
            Return Me.Equals(CType(obj, MeasurementId))
        End Function

        ''' <summary>
        ''' Returns hash code of the own guid
        ''' </summary>
        ''' <returns>Hashcode of the own guid</returns>
        Public Overrides Function GetHashCode() As Integer
            ' Equal Guids give equal hashes, which keeps the hash consistent with Equals.
            Return Me._id.GetHashCode
        End Function

        ''' <summary>
        ''' Returns the stringify version of the own guid
        ''' </summary>
        ''' <returns>String representation of own Id value</returns>
        Public Overrides Function ToString() As String
            ' This is the Guid's default string form.
            Return Me._id.ToString
        End Function

    End Class
End Namespace
