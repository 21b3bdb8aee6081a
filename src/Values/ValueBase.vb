' Serves as the common base of the value classes. It holds one untyped data object and hands every
' assignment of it to a PropertySetter created for the instance. It also supplies equality,
' hashing, cloning and XML serialization for derived values. Derived classes name a Format type,
' from which StandardFormat builds a fresh format object, and supply blank instances through
' CreateInstanceCore for cloning. XML reading and writing pass a dictionary of named elements
' through XmlSerializator, and derived classes extend it by overriding AddToWriteDictionary and
' HandleReadDictionary.
Imports System.ComponentModel
Imports System.Runtime.Serialization
Imports System.Xml
Imports System.Xml.Schema
Imports System.Xml.Serialization

Imports Obdedex.BuildingBlocks.Serializator
Imports Obdedex.MeasurementFramework.Common
Imports Obdedex.MeasurementFramework.Formats
Imports Obdedex.MeasurementFramework.Session

Namespace Obdedex.MeasurementFramework.Values

<XmlRoot("ValueBase", Namespace:="http://schemas.example/MMF/")>
<KnownType(GetType(ValueEmpty))>
Public MustInherit Class ValueBase
    Implements IXmlSerializable, IPropertyChanged, ICloneable

    Public Event PropertyChanged As PropertyChangedEventHandler Implements IPropertyChanged.PropertyChanged

    Protected Const [Namespace] As String = "http://schemas.example/MMF/"

    Private _data As Object
    ''' <summary>
    ''' Created in the constructor for this instance and used only by the Data setter.
    ''' </summary>
    Private ReadOnly _propertyChange As PropertySetter
    Private Shared _propertyInfoData As System.Linq.Expressions.Expression(Of Func(Of Object))

    <DataMember>
    <EditorBrowsable(ComponentModel.EditorBrowsableState.Always)>
    Public Overridable Property Data As Object
        Get
            Return Me._data
        End Get
        Protected Set(value As Object)
            ' The expression is built on the first Data assignment of any instance and then kept
            ' in the shared field for all later assignments.
            If _propertyInfoData Is Nothing Then _propertyInfoData = Function() Me.Data
            Me._propertyChange.SetValueAndRaiseEvent(value, Me._data, _propertyInfoData)
        End Set
    End Property

    Public MustOverride ReadOnly Property FormatType As Type

    Public ReadOnly Property StandardFormat As Format
        Get
            ' A new format object is created on every read. FormatType must name a Format type
            ' with a public parameterless constructor, or Activator or the cast throws.
            Return DirectCast(Activator.CreateInstance(FormatType), Format)
        End Get
    End Property

    Public Overridable Sub SetData(newData As Object)
        Data = newData
    End Sub

    <EditorBrowsable(ComponentModel.EditorBrowsableState.Always)>
    Public Shared Function Empty() As ValueEmpty
        Return New ValueEmpty()
    End Function

    ''' <summary>
    ''' Checks if valueBase argument is of the same type and containing the same value.
    ''' </summary>
    Public Overrides Function Equals(valueBase As Object) As Boolean
        If valueBase Is Nothing Then
            Return False
        End If

        ' Requires the exact same runtime type, so a ValueOfInteger and a ValueOfDouble never
        ' compare equal even when they hold the same number.
        If valueBase.GetType IsNot Me.GetType Then
            Return False
        End If

        Return Me.IsEqual(DirectCast(valueBase, ValueBase))
    End Function

    Public Overrides Function GetHashCode() As Integer
        ' Agrees with Equals: equal values share a type, and either both hold Nothing, giving the
        ' type's hash, or hold equal data.
        If Me.Data Is Nothing Then
            Return Me.GetType.GetHashCode
        Else
            Return Me.Data.GetHashCode
        End If
    End Function

    ''' <summary>
    ''' Compares only the data, not the runtime types as Equals does, and throws on a Nothing
    ''' argument instead of returning False.
    ''' </summary>
    Public Function IsEqual(valueBase As ValueBase) As Boolean
        If valueBase Is Nothing Then
            Throw New ArgumentNullException("valueBase")
        End If

        If (Me.Data Is Nothing) AndAlso (valueBase.Data Is Nothing) Then
            Return True
        ElseIf Me.Data IsNot Nothing AndAlso Me.Data.Equals(valueBase.Data) Then
            Return True
        End If

        Return False
    End Function

    Protected Sub New()
        Me._propertyChange = New PropertySetter(Me)
    End Sub

    <EditorBrowsable(ComponentModel.EditorBrowsableState.Always)>
    Public Shared Function CreateInstance(type As Type, ParamArray constructorParameters As Object()) As ValueBase
        If type Is Nothing Then
            Throw New ArgumentNullException("type")
        End If
        ' IsSubclassOf is False for ValueBase itself. Abstract subclasses pass this check but make
        ' Activator throw.
        If Not type.IsSubclassOf(GetType(ValueBase)) Then
            Throw New ArgumentException(My.Resources.Strings.ValueBase_CreateInstance_TypeHasDerivedFromValueBase, "type")
        End If

        ' With no arguments the public parameterless constructor is used; otherwise Activator
        ' picks the constructor that matches the argument types.
        If constructorParameters.Count = 0 Then
            Return DirectCast(Activator.CreateInstance(type), ValueBase)
        Else
            Return DirectCast(Activator.CreateInstance(type, constructorParameters), ValueBase)
        End If
    End Function

    Friend Sub OnPropertyChanged(e As System.ComponentModel.PropertyChangedEventArgs) Implements IPropertyChanged.OnPropertyChanged
        RaiseEvent PropertyChanged(Me, e)
    End Sub

    Public Function GetSchema() As XmlSchema Implements IXmlSerializable.GetSchema
        Return Nothing
    End Function

    Public Sub ReadXml(reader As XmlReader) Implements IXmlSerializable.ReadXml
        If reader Is Nothing Then
            Throw New ArgumentNullException("reader")
        End If

        reader.MoveToContent()

        ' Read before ReadStartElement, because afterwards the reader has moved past the start
        ' tag. An empty element has no end tag, so ReadEndElement must be skipped for it.
        Dim isEmptyElement As Boolean = reader.IsEmptyElement
        reader.ReadStartElement()

        If Not isEmptyElement Then
            Dim serializer As New XmlSerializator([Namespace], KnownTypesLocator.KnownTypes)
            Dim dictionary As XmlElementDictionary = serializer.ReadXml(reader)
            HandleReadDictionary(dictionary)
            ' Runs after HandleReadDictionary, so the reader must stand on this element's end tag
            ' once the dictionary has been read.
            reader.ReadEndElement()
        End If
    End Sub

    Protected Overridable Sub HandleReadDictionary(dictionary As XmlElementDictionary)
        If dictionary Is Nothing Then
            Throw New ArgumentNullException("dictionary")
        End If

        ' A missing Data entry leaves Data unchanged rather than clearing it.
        If dictionary.ContainsKey("Data") Then
            Me.Data = dictionary.Item("Data")
        End If
    End Sub

    Public Sub WriteXml(writer As XmlWriter) Implements IXmlSerializable.WriteXml
        Dim serializer As New XmlSerializator([Namespace], KnownTypesLocator.KnownTypes)
        Dim dictionary As New XmlElementDictionary()
        Me.AddToWriteDictionary(dictionary)
        serializer.WriteXml(writer, dictionary)
    End Sub

    Protected Overridable Sub AddToWriteDictionary(dictionary As XmlElementDictionary)
        If dictionary Is Nothing Then
            Throw New ArgumentNullException("dictionary")
        End If

        ' Nothing data writes no Data entry, and on reading the missing entry then leaves Data as
        ' it is.
        If Me.Data IsNot Nothing Then
            dictionary.Add("Data", Me.Data)
        End If
    End Sub

    ''' <summary>
    ''' Must return a new blank instance of the derived type; Value(Of T).Clone fills it with the
    ''' copied data.
    ''' </summary>
    Protected MustOverride Function CreateInstanceCore() As ValueBase
    Public MustOverride Function Clone() As ValueBase
    ''' <summary>
    ''' Explicit ICloneable implementation that forwards to the typed Clone.
    ''' </summary>
    Private Function ICloneable_Clone() As Object Implements ICloneable.Clone
        Return Me.Clone()
    End Function
End Class
End Namespace
