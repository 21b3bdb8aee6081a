' A measurement item holds a value result, an identifier triple of item, sensor and device types,
' a health state and a hidden measurement device, and raises PropertyChanged when any of them is
' set through its property. The Result setter moves a listener from the old value to the new one,
' so changes inside the current result come out as AnyPropertyInResultChanged. XML reading and
' writing pass a dictionary keyed by the PropertyName constants to XmlSerializator, so element
' names come from those constants and not from the class layout. Equals, GetHashCode and Clone use
' the triple, the result and the health; the device only counts in IdentifierAndDeviceAreEqual.
Imports System.ComponentModel
Imports System.Runtime.Serialization
Imports System.Text
Imports System.Xml
Imports System.Xml.Schema
Imports System.Xml.Serialization

Imports Obdedex.BuildingBlocks.Serializator

Imports Obdedex.MeasurementFramework.Common
Imports Obdedex.MeasurementFramework.Device
Imports Obdedex.MeasurementFramework.Session
Imports Obdedex.MeasurementFramework.Types
Imports Obdedex.MeasurementFramework.Values

Namespace Obdedex.MeasurementFramework.Measurement
''' <summary>
''' The namespace here is the same string passed to XmlSerializator in ReadXml and WriteXml, so
''' change all three together.
''' </summary>
<Serializable()>
<XmlRoot("MeasurementItem", Namespace:="http://ns.vendor.example/MMF/")>
Public Class MeasurementItem
	Implements IXmlSerializable, IPropertyChanged, ICloneable

	'Public Constant PropertyNameXXX contains the name of a property XXX from a class. It allows inside e.g. OnPropertyChanged to use for the property name a typesafe string (IntelliSense!)
	Public Const PropertyNameResult As String = "Result"
	''' <summary>
	''' These names are also the element keys used by ReadXml and WriteXml, so renaming one changes
	''' the serialized format and data written earlier can no longer be read into that property.
	''' </summary>
	Public Const PropertyNameMeasurementItemHealth As String = "MeasurementItemHealth"
	Public Const PropertyNameMeasurementDevice As String = "MeasurementDevice"
	Public Const PropertyNameIdentifierTriple As String = "IdentifierTriple"

#Region "Events"

	Public Event PropertyChanged As PropertyChangedEventHandler Implements IPropertyChanged.PropertyChanged

	''' <summary>
	''' Raised with the result object as sender, not this item, each time the current Result raises
	''' its own PropertyChanged.
	''' </summary>
	Public Event AnyPropertyInResultChanged As EventHandler(Of PropertyChangedEventArgs)

#End Region

#Region "Public Properties"

	<XmlElement>
	<DataMember()>
	Public Property IdentifierTriple As MeasurementItemIdentifierTriple
		Get
			Return _identifierTriple
		End Get
		Private Set
			' The setter is private, so only the constructor and ReadXml can replace the triple.
			_identifierTriple = Value
			OnPropertyChanged(New PropertyChangedEventArgs(PropertyNameIdentifierTriple))
		End Set
	End Property

	''' <summary>
	''' Nothing in this class reads or writes this property; the constructor, ReadXml and WriteXml
	''' use the backing field, so no PropertyChanged for the device is raised from them.
	''' </summary>
	<DataMember()>
	<Obsolete("Do not take it from here. Should become private for ")>
	Private Property MeasurementDevice As MeasurementDevice
		Get
			Return _measurementDevice
		End Get
		Set
			_measurementDevice = Value
			OnPropertyChanged(New PropertyChangedEventArgs(PropertyNameMeasurementDevice))
		End Set
	End Property

	<DataMember>
	Public Property MeasurementItemHealth As MeasurementHealth
		Get
			Return _measurementItemHealth
		End Get
		Set
			_measurementItemHealth = Value
			OnPropertyChanged(New PropertyChangedEventArgs(PropertyNameMeasurementItemHealth))
		End Set
	End Property

	<DataMember(Name:=PropertyNameResult)>
	Public Property Result As ValueBase
		Get
			Return _result
		End Get
		Friend Set(value As ValueBase)

			' Nothing becomes an empty value, so Result is never Nothing after a set; Equals,
			' GetHashCode and Clone call its members without a null check.
			If (value Is Nothing) Then
				value = ValueBase.Empty()
			End If

			'Unhook eventlistener from existing object.
			If (_result IsNot Nothing) Then
				' Without this, the old result would keep raising AnyPropertyInResultChanged
				' through this item after being replaced.
				RemoveHandler _result.PropertyChanged, AddressOf OnAnyPropertyInResultChanged
			End If

			_result = value
			' PropertyChanged fires before the new result is hooked, so a listener that changes
			' the new result at this point does not trigger AnyPropertyInResultChanged.
			OnPropertyChanged(New PropertyChangedEventArgs(PropertyNameResult))

			'Hook eventlistener to new object.
			If (_result IsNot Nothing) Then
				AddHandler _result.PropertyChanged, AddressOf OnAnyPropertyInResultChanged
			End If

		End Set
	End Property

#End Region

#Region "Event Handler"

	Private Sub OnAnyPropertyInResultChanged(sender As Object, e As PropertyChangedEventArgs)
		RaiseEvent AnyPropertyInResultChanged(sender, e)
	End Sub

#End Region

#Region "Constructor"

	''' <summary>
	''' The result starts as the empty value from the field initializer and the device is the empty
	''' device set by the constructor.
	''' </summary>
	Public Shared Function Empty() As MeasurementItem
		Dim idTriple As New MeasurementItemIdentifierTriple(
			ItemType.Empty(),
			SensorType.Empty(),
			DeviceType.Empty())

		Return New MeasurementItem(idTriple)
	End Function

	Public Sub New(result As ValueBase,
				   typeIdentifier As MeasurementItemIdentifierTriple)
		Me.New(typeIdentifier)

		' Goes through the setter so that Nothing is replaced by an empty value and the change
		' listener is attached.
		Me.Result = result
	End Sub

	Public Sub New(typeIdentifier As MeasurementItemIdentifierTriple)
		IdentifierTriple = typeIdentifier
		' Set on the field, so no PropertyChanged is raised for the device.
		_measurementDevice = New EmptyMeasurementDevice()
	End Sub

	''' <summary>
	''' For the XMLSerialization
	''' </summary>
	Private Sub New()
		'Do nothing
	End Sub

#End Region

#Region "Public Methods"

	Public Shared Function IdentifierTriplesAreEqual(measurementItem1 As MeasurementItem,
													 measurementItem2 As MeasurementItem) As Boolean

		If (measurementItem1 Is Nothing) Then Throw New ArgumentNullException("measurementItem1")
		If (measurementItem2 Is Nothing) Then Throw New ArgumentNullException("measurementItem2")

		If (measurementItem1.IdentifierTriple.Equals(measurementItem2.IdentifierTriple)) Then
			Return True
		Else
			Return False
		End If

	End Function

	Public Shared Function IdentifierAndDeviceAreEqual(measurementItem1 As MeasurementItem,
													   measurementItem2 As MeasurementItem) As Boolean

		If (measurementItem1 Is Nothing) Then Throw New ArgumentNullException("measurementItem1")
		If (measurementItem2 Is Nothing) Then Throw New ArgumentNullException("measurementItem2")

		' Object.Equals treats two Nothing devices as equal and calls the device's Equals
		' otherwise.
		If (IdentifierTriplesAreEqual(measurementItem1, measurementItem2) AndAlso
			Object.Equals(measurementItem1._measurementDevice, measurementItem2._measurementDevice)) Then
			Return True
		Else
			Return False
		End If
	End Function

	Public Function GetSchema() As XmlSchema Implements IXmlSerializable.GetSchema
		Return Nothing
	End Function

	Public Sub ReadXml(reader As XmlReader) Implements IXmlSerializable.ReadXml

		'If we would serialize all Properties automatically here, we would end up in a situation that re-arranging namespaces breaks all serialized data
		'Instead, we need to explicitly refrence the names of the properties here and deserialize them one by one.
		If (reader Is Nothing) Then Throw New ArgumentNullException(NameOf(reader))

		' Read before ReadStartElement, which moves the reader; an empty element such as a
		' self-closing MeasurementItem has no end tag, so ReadEndElement must be skipped for it.
		Dim isEmptyElement As Boolean = reader.IsEmptyElement
		If (reader.LocalName = NameOf(MeasurementItem)) Then
			reader.ReadStartElement()
		End If

		If (Not isEmptyElement) Then

			' Maps element names to target types for the deserializer; Result has no entry here,
			' but it is still applied below if the returned elements contain it.
			Dim typedictionary = New XmlElementTypeDictionary()

			typedictionary.Add(PropertyNameIdentifierTriple,
								   GetType(MeasurementItemIdentifierTriple))

			' The device is read as DeserializedDevice and then cast to MeasurementDevice when
			' stored.
			typedictionary.Add(PropertyNameMeasurementDevice,
								   GetType(DeserializedDevice))

			typedictionary.Add(PropertyNameMeasurementItemHealth,
								   GetType(MeasurementHealth))

			Dim serializer = New XmlSerializator("http://ns.vendor.example/MMF/", KnownTypesLocator.KnownTypes)
			Dim allFoundElements = serializer.ReadXml(reader, typedictionary)

			If (allFoundElements.ContainsKey(PropertyNameIdentifierTriple)) Then
				Me.IdentifierTriple = CType(allFoundElements(PropertyNameIdentifierTriple), MeasurementItemIdentifierTriple)
			End If

			If (allFoundElements.ContainsKey(PropertyNameMeasurementDevice)) Then
				' Stored on the field, so no PropertyChanged is raised for the device.
				Me._measurementDevice = CType(allFoundElements(PropertyNameMeasurementDevice), MeasurementDevice)
			End If

			If (allFoundElements.ContainsKey(PropertyNameMeasurementItemHealth)) Then
				' The stored value goes through CInt before becoming the enum, so a numeric value
				' of 2 turns into the MeasurementHealth member whose value is 2.
				Me.MeasurementItemHealth = CType(CInt(allFoundElements(PropertyNameMeasurementItemHealth)), MeasurementHealth)
			End If

			If (allFoundElements.ContainsKey(PropertyNameResult)) Then
				' Uses the setter so the listener moves to the new result and a Nothing entry
				' becomes an empty value.
				Me.Result = CType(allFoundElements(PropertyNameResult), ValueBase)
			End If

			reader.ReadEndElement()
		End If
	End Sub

	Public Sub WriteXml(writer As XmlWriter) Implements IXmlSerializable.WriteXml
		' Elements are written in this order: triple, device, health, result.
		Dim dictionary = New XmlElementDictionary()

		dictionary.Add(PropertyNameIdentifierTriple, IdentifierTriple)
		dictionary.Add(PropertyNameMeasurementDevice, Me._measurementDevice)
		dictionary.Add(PropertyNameMeasurementItemHealth, Me.MeasurementItemHealth)
		dictionary.Add(PropertyNameResult, Me.Result)

		Dim serializer = New XmlSerializator("http://ns.vendor.example/MMF/", KnownTypesLocator.KnownTypes)
		serializer.WriteXml(writer, dictionary)

	End Sub

	Public Overrides Function ToString() As String
		Dim result As New StringBuilder()
		result.Append("MeasurementItem")
		' The triple can be Nothing on an item built by the private constructor; a missing type or
		' label gives an empty part, e.g. "MeasurementItem - Item: A, Sensor: , Device: B".
		If (Me.IdentifierTriple IsNot Nothing) Then
			result.Append(" - Item: ")
			result.Append(GetLabelForType(Me.IdentifierTriple.ItemType))
			result.Append(", Sensor: ")
			result.Append(GetLabelForType(Me.IdentifierTriple.SensorType))
			result.Append(", Device: ")
			result.Append(GetLabelForType(Me.IdentifierTriple.DeviceType))
		End If
		Return result.ToString()
	End Function

#End Region

#Region "Private Methods"

	Private Sub OnPropertyChanged(e As PropertyChangedEventArgs) Implements IPropertyChanged.OnPropertyChanged
		RaiseEvent PropertyChanged(Me, e)
	End Sub

	Private Shared Function GetLabelForType(type As AbstractType) As String
		If (type IsNot Nothing AndAlso type.LabelResource IsNot Nothing) Then
			Return type.LabelResource.Identifier
		Else
			Return String.Empty
		End If
	End Function

#End Region

#Region "Base Class Methods"

	Public Overrides Function Equals(obj As Object) As Boolean
		Dim other = TryCast(obj, MeasurementItem)

		If (other IsNot Nothing) Then
			' The device is left out, matching GetHashCode, so items that differ only in device
			' are equal here.
			Return (Me.IdentifierTriple.Equals(other.IdentifierTriple) AndAlso
					Me.Result.Equals(other.Result) AndAlso
					Me.MeasurementItemHealth = other.MeasurementItemHealth)
		Else
			Return False
		End If
	End Function

	''' <summary>
	''' Uses the same three values as Equals, so items that are equal always get the same hash.
	''' </summary>
	Public Overrides Function GetHashCode() As Integer
		'using XOR (^) generates more random hash codes (random enough...)
		Return IdentifierTriple.GetHashCode() Xor
			   Result.GetHashCode() Xor
			   MeasurementItemHealth.GetHashCode()

	End Function

#End Region

#Region "Clone"

	Public Function Clone() As MeasurementItem
		' The result is cloned but the triple reference is shared, and the device is not copied:
		' the clone gets an empty device from the constructor.
		Return New MeasurementItem(Me.Result.Clone(), Me.IdentifierTriple) With {
			.MeasurementItemHealth = Me.MeasurementItemHealth
		}
	End Function

	''' <summary>
	''' Explicit ICloneable member that returns the typed Clone as Object.
	''' </summary>
	Private Function CloneIt() As Object Implements ICloneable.Clone
		Return Clone()
	End Function

#End Region

	Private _identifierTriple As MeasurementItemIdentifierTriple

	Private _measurementDevice As MeasurementDevice

	Private _measurementItemHealth As MeasurementHealth

	''' <summary>
	''' Keeps Result non-null even on an item built by the private constructor before ReadXml runs.
	''' </summary>
	Private _result As ValueBase = ValueBase.Empty()

End Class
End Namespace
