Imports System.Runtime.Serialization

Namespace Obdedex.MeasurementFramework.Types
    ''' <summary>
    ''' The kind of a measured or derived item (dose, start time, ...), sorted into a category.
    ''' The contract name and namespace fix the serialized form.
    ''' </summary>
    <DataContract(Name:="ItemType", [Namespace]:="http://ns.obdedex.de/MMF/")>
    Public Class ItemType
        Inherits AbstractType

        <DataMember(Name:="Category")>
        Private _category As ItemTypeCategory

        ''' <summary>
        ''' Creates an item type in the empty category.
        ''' </summary>
        Public Sub New(ByVal id As Guid, ByVal labelResource As LabelResource)
            Me.New(id, labelResource, StandardItemTypeCategories.EmptyCategory)
        End Sub

        ''' <summary>
        ''' Creates an item type in the given category. A Nothing category becomes the empty
        ''' category, so Category is never Nothing.
        ''' </summary>
        Public Sub New(ByVal id As Guid, ByVal labelResource As LabelResource, ByVal category As ItemTypeCategory)
            MyBase.New(id, labelResource)
            Me._category = If(category, StandardItemTypeCategories.EmptyCategory)
        End Sub

        ''' <summary>
        ''' The category the item type belongs to. Used as a dictionary key, so it is never Nothing.
        ''' </summary>
        Public ReadOnly Property Category As ItemTypeCategory
            Get
                Return Me._category
            End Get
        End Property

        ''' <summary>
        ''' Each call builds a new instance with the same fixed id, so two results are never the
        ''' same reference.
        ''' </summary>
        Public Shared Function Empty() As ItemType
            Dim labels As New LabelResourceManager(GetType(LabelResource))

            Return New ItemType(New Guid("5B0D8E3A-41C7-4F2B-9A61-3D7E2C9F0A14"), labels.LabelResource("ItemEmpty"))
        End Function

    End Class
End Namespace
