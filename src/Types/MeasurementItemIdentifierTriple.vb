Imports System.Runtime.Serialization

Namespace Obdedex.MeasurementFramework.Types
    ''' <summary>
    ''' Identifies a measurement item by its item type, sensor type and device type. Immutable;
    ''' two triples are equal when all three parts are equal (by id), so a triple works as a
    ''' dictionary key.
    ''' </summary>
    ''' <remarks>
    ''' The data contract serializer does not run the constructor, so the parts live in the fields
    ''' marked as data members. The contract name and namespace fix the serialized form.
    ''' </remarks>
    <DataContract(Name:="MeasurementItemIdentifierTriple", [Namespace]:="http://ns.obdedex.de/MMF/")>
    Public Class MeasurementItemIdentifierTriple

        <DataMember(Name:="ItemType")>
        Private _itemType As ItemType

        <DataMember(Name:="SensorType")>
        Private _sensorType As SensorType

        <DataMember(Name:="DeviceType")>
        Private _deviceType As DeviceType

        ''' <summary>
        ''' Throws ArgumentNullException when any part is Nothing.
        ''' </summary>
        Public Sub New(ByVal itemType As ItemType, ByVal sensorType As SensorType, ByVal deviceType As DeviceType)
            If itemType Is Nothing Then Throw New ArgumentNullException(NameOf(itemType))
            If sensorType Is Nothing Then Throw New ArgumentNullException(NameOf(sensorType))
            If deviceType Is Nothing Then Throw New ArgumentNullException(NameOf(deviceType))

            Me._itemType = itemType
            Me._sensorType = sensorType
            Me._deviceType = deviceType
        End Sub

        Public ReadOnly Property ItemType As ItemType
            Get
                Return Me._itemType
            End Get
        End Property

        Public ReadOnly Property SensorType As SensorType
            Get
                Return Me._sensorType
            End Get
        End Property

        Public ReadOnly Property DeviceType As DeviceType
            Get
                Return Me._deviceType
            End Get
        End Property

        ''' <summary>
        ''' Equal when the other object is a triple whose three parts are equal to these.
        ''' </summary>
        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            Dim other As MeasurementItemIdentifierTriple = TryCast(obj, MeasurementItemIdentifierTriple)
            If other Is Nothing Then Return False

            Return Object.Equals(Me._itemType, other._itemType) AndAlso
                   Object.Equals(Me._sensorType, other._sensorType) AndAlso
                   Object.Equals(Me._deviceType, other._deviceType)
        End Function

        ''' <summary>
        ''' Combines the hashes of the three parts, matching Equals. Shifts and Xor cannot
        ''' overflow, which integer multiplication would under the overflow checks.
        ''' </summary>
        Public Overrides Function GetHashCode() As Integer
            Return Me._itemType.GetHashCode() Xor (Me._sensorType.GetHashCode() << 11) Xor (Me._deviceType.GetHashCode() << 22)
        End Function

    End Class
End Namespace
