' Adds a typed view over ValueBase's untyped Data, so derived value classes read and set their
' data as T. Data casts the stored object back to T and leaves storage to the base property. Clone
' copies ICloneable data and hands it to a fresh instance made by CreateInstanceCore.
Imports System.Xml.Serialization

Namespace Obdedex.MeasurementFramework.Values

<XmlRoot(Namespace:="http://schemas.example/MMF/")>
    Public MustInherit Class Value(Of T)
        Inherits ValueBase

        Public Shadows Property Data As T
            Get
                ' With nothing stored, a value type T reads back as its default, for example 0 for
                ' Integer.
                Return CType(MyBase.Data, T)
            End Get
            Protected Set(value As T)
                MyBase.Data = value
            End Set
        End Property

        Protected Sub New(data As T)
            MyBase.Data = data
        End Sub

        Protected Sub New()
            ' Parameterless constructor for serialization
        End Sub

        Public Overridable Overloads Sub SetData(newData As T)
            ' For a value type T this check never fires, since such an argument cannot be Nothing.
            If newData Is Nothing Then
                Throw New ArgumentNullException("newData")
            End If

            MyBase.SetData(newData)
        End Sub

        Public Overrides Function Clone() As ValueBase
            Dim clonedData As T
            ' ICloneable data is copied deeply; other data, and Nothing, are taken over as they are.
            If TypeOf Data Is ICloneable Then
                clonedData = CType(DirectCast(Data, ICloneable).Clone, T)
            Else
                clonedData = Data
            End If

            Dim copy As ValueBase = Me.CreateInstanceCore()
            ' Because copy is typed as ValueBase, this calls the Object overload of SetData, so
            ' Nothing passes without the null check of the typed overload.
            copy.SetData(clonedData)

            Return copy
        End Function
    End Class
End Namespace
