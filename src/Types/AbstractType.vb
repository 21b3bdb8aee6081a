Imports System.Runtime.Serialization

Namespace Obdedex.MeasurementFramework.Types
    ''' <summary>
    ''' Base of all identity types (item, sensor, device, category, device class). An identity is a
    ''' fixed id with a localized label. Two identities are equal when their ids are equal, whatever
    ''' their concrete type, so a category built with an item type's id equals that item type.
    ''' </summary>
    ''' <remarks>
    ''' The data contract serializer does not run constructors, so the state lives in the fields
    ''' marked as data members. The contract namespace fixes the serialized form.
    ''' </remarks>
    <DataContract(Name:="AbstractType", [Namespace]:="http://ns.obdedex.de/MMF/")>
    Public MustInherit Class AbstractType

        <DataMember(Name:="Id")>
        Private _id As Guid

        <DataMember(Name:="LabelResource")>
        Private _labelResource As LabelResource

        Protected Sub New(ByVal id As Guid, ByVal labelResource As LabelResource)
            Me._id = id
            Me._labelResource = labelResource
        End Sub

        ''' <summary>
        ''' The fixed id that identifies this type.
        ''' </summary>
        Public ReadOnly Property Id As Guid
            Get
                Return Me._id
            End Get
        End Property

        ''' <summary>
        ''' The labels of this type in the current culture.
        ''' </summary>
        Public ReadOnly Property LabelResource As LabelResource
            Get
                Return Me._labelResource
            End Get
        End Property

        ''' <summary>
        ''' Compares by id alone, across all subclasses. The label is not compared.
        ''' </summary>
        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            Dim other As AbstractType = TryCast(obj, AbstractType)
            If other Is Nothing Then Return False

            Return Me._id = other._id
        End Function

        ''' <summary>
        ''' Hashes the id only, matching Equals.
        ''' </summary>
        Public Overrides Function GetHashCode() As Integer
            Return Me._id.GetHashCode()
        End Function

        ''' <summary>
        ''' The label in the current culture, as FormatForValueOfAbstractType shows types, so a
        ''' ValueOfItemType shown through the string format prints it.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return Me._labelResource.Label
        End Function

    End Class
End Namespace
