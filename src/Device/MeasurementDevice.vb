Imports System.IO
Imports System.Xml
Imports System.Xml.Serialization

Imports Obdedex.BuildingBlocks.Serializator
Imports Obdedex.MeasurementFramework.Common
Imports Obdedex.MeasurementFramework.Formats
Imports Obdedex.MeasurementFramework.Measurement
Imports Obdedex.MeasurementFramework.Session
Imports Obdedex.MeasurementFramework.Types
Imports Obdedex.MeasurementFramework.Units

Namespace Obdedex.MeasurementFramework.Device


	''' <summary>
	''' Equality and hash code follow DeviceInformation only; the XML body is written and read as
	''' named entries through XmlSerializator under the namespace in [NameSpace].
	''' </summary>
	<XmlRoot("MeasurementDevice", Namespace:="http://ns.obdedex.de/MMF/")>
	Public MustInherit Class MeasurementDevice
		Implements IConnectToAMeasurementDevice
		Implements IDisposable
		Implements ICanShowErrors
		Implements IXmlSerializable

#Region "Non-static"

		Private _deviceInformation As DeviceConcreteInformation
		Private _connectionIsOpen As Boolean

		Private _currentMeasurement As SingleMeasurement

		Private _manipulator As MeasurementManipulator

		Public MustOverride ReadOnly Property DeviceState As DeviceState

		Public Shared Function Empty() As EmptyMeasurementDevice

			' Returns a new instance on every call, not a shared one.
			Return New EmptyMeasurementDevice()

		End Function

		''' <summary>
		''' Should always get the information from the device.
		''' </summary>       
		Protected Sub New(ByVal deviceInformation As DeviceConcreteInformation)

			If deviceInformation Is Nothing Then
				Throw New ArgumentNullException("deviceInformation")
			End If

			_deviceInformation = deviceInformation

		End Sub

		Public MustOverride Sub OpenConnection() Implements IConnectToAMeasurementDevice.OpenConnection
		Public MustOverride Sub CloseConnection() Implements IConnectToAMeasurementDevice.CloseConnection


		Public Event ConnectionStateChanged As EventHandler(Of DeviceConnectionStateChangedEventArgs)
		Public Event DeviceStateChanged As EventHandler(Of DeviceStateChangedEventArgs)
		Public Event ExceptionOccurred As EventHandler(Of ExceptionEventArgs)
		Public Event CurrentMeasurementRenewed As EventHandler

		Private _errorText As String
		Public ReadOnly Property ErrorText As String Implements ICanShowErrors.ErrorText
			Get
				Return _errorText
			End Get
		End Property

		''' <summary>
		''' The hardware, manufacturer and version number related information the concrete device reports.
		''' </summary>        
		Public ReadOnly Property DeviceInformation As DeviceConcreteInformation
			Get
				Return _deviceInformation
			End Get
		End Property

		Public Property CurrentMeasurement As SingleMeasurement
			Get
				Return _currentMeasurement
			End Get
			Protected Set(value As SingleMeasurement)
				_currentMeasurement = value
				' Raised asynchronously on every set, even when the same measurement is assigned
				' again.
				OnCurrentMeasurementRenewed(Me, New EventArgs())
			End Set
		End Property

		Protected MustOverride Property DeviceTypeInternal As DeviceType
		Public ReadOnly Property DeviceType As DeviceType
			Get
				Return DeviceTypeInternal
			End Get
		End Property

		Public ReadOnly Property ConnectionIsOpen As Boolean
			Get
				Return _connectionIsOpen
			End Get
		End Property


		''' <summary>
		''' The measurement manipulator is used to correct device specific characteristics of the
		''' measured magnitude ( = measurement value) or the base unit of the measured magnitude.
		''' </summary>
		Protected Property Manipulator As MeasurementManipulator
			Get
				Return _manipulator
			End Get
			Set(value As MeasurementManipulator)
				_manipulator = value
			End Set
		End Property

		Private Delegate Sub CurrentMeasurementRenewedDelegate(sender As Object, e As EventArgs)
		Private Delegate Sub ConnectionStateChangedDelegate(sender As Object, e As DeviceConnectionStateChangedEventArgs)
		Private Delegate Sub DeviceStateChangedDelegate(sender As Object, e As DeviceStateChangedEventArgs)
		Private Delegate Sub ExceptionOccurredDelegate(sender As Object, e As ExceptionEventArgs)

		''' <summary>
		''' Events are raised with BeginInvoke, so handlers run on a thread-pool thread after the
		''' raising method may have returned. EndInvoke is never called, so a handler exception does
		''' not reach the code that raised the event.
		''' </summary>
		Private _raiseCurrentMeasurementRenewed As New CurrentMeasurementRenewedDelegate(Sub(sender As Object, e As EventArgs) RaiseEvent CurrentMeasurementRenewed(sender, e))
		Private _raiseConnectionStateChanged As New ConnectionStateChangedDelegate(Sub(sender As Object, e As DeviceConnectionStateChangedEventArgs) RaiseEvent ConnectionStateChanged(sender, e))
		Private _raiseDeviceStateChanged As New DeviceStateChangedDelegate(Sub(sender As Object, e As DeviceStateChangedEventArgs) RaiseEvent DeviceStateChanged(sender, e))
		Private _raiseExceptionOccurred As New ExceptionOccurredDelegate(Sub(sender As Object, e As ExceptionEventArgs) RaiseEvent ExceptionOccurred(sender, e))

		Protected Sub SetErrorText(ByVal text As String)
			' The first error wins: later texts are ignored until ResetErrorText empties the
			' field.
			If String.IsNullOrEmpty(_errorText) Then
				_errorText = text
			End If
		End Sub
		Protected Sub SetErrorText(e As Exception, defaultText As String)

			Dim shortMessage As String = GetErrorTextFromException(e, defaultText)
			SetErrorText(shortMessage)

		End Sub

		Protected Sub ResetErrorText()
			_errorText = String.Empty
		End Sub

		Private Function GetErrorTextFromException(ex As Exception, defaultText As String) As String

			' Falls back to defaultText when the exception has no short label or it is empty.
			Dim shortName As String = ex.GetShortLabelFromExceptionIfExists()

			If shortName IsNot Nothing AndAlso Not String.IsNullOrEmpty(shortName) Then
				Return shortName
			End If

			Return defaultText

		End Function

		Protected Sub OnCurrentMeasurementRenewed(ByVal sender As Object, ByVal e As EventArgs)
			_raiseCurrentMeasurementRenewed.BeginInvoke(sender, e, Nothing, Nothing)
		End Sub

		''' <summary>
		''' If a device closes the connection you should call this method.
		''' </summary>        
		Protected Sub SetConnectionState(ByVal isOpen As Boolean)
			' forward request to own handler
			OnConnectionStateChanged(Me, New DeviceConnectionStateChangedEventArgs(isOpen))
		End Sub
		Private Sub OnConnectionStateChanged(ByVal sender As Object, ByVal e As DeviceConnectionStateChangedEventArgs)
			' only raise events on changes between open & close, not change with same values
			If e.ConnectionIsOpen <> _connectionIsOpen Then
				' The field is updated before the asynchronous raise, so ConnectionIsOpen already
				' shows the new state in handlers. A new device starts closed, so
				' SetConnectionState(False) raises nothing.
				_connectionIsOpen = e.ConnectionIsOpen
				_raiseConnectionStateChanged.BeginInvoke(sender, e, Nothing, Nothing)
			End If
		End Sub


		Protected Sub OnDeviceStateChanged(ByVal sender As Object, ByVal e As DeviceStateChangedEventArgs)
			_raiseDeviceStateChanged.BeginInvoke(sender, e, Nothing, Nothing)
		End Sub


		Protected Sub OnExceptionOccurred(ByVal sender As Object, ByVal e As ExceptionEventArgs)
			_raiseExceptionOccurred.BeginInvoke(sender, e, Nothing, Nothing)
		End Sub

		Public Overrides Function Equals(obj As Object) As Boolean

			If obj Is Nothing Then
				Return False
			End If
			Dim measurementDevice = TryCast(obj, MeasurementDevice)
			If measurementDevice Is Nothing Then
				Return False
			End If

			' Devices of different subclasses are equal when their DeviceInformation is equal.
			Return _deviceInformation.Equals(measurementDevice.DeviceInformation)

		End Function

		Public Overrides Function GetHashCode() As Integer

			Return _deviceInformation.GetHashCode()

		End Function

#End Region 'Non-static


#Region "Serialization"

		Const [NameSpace] As String = "http://ns.obdedex.de/MMF/"   ' Page 146 (if you change something in this file which breaks serialization, than you must manipulate this)

		Public Function GetSchema() As System.Xml.Schema.XmlSchema Implements System.Xml.Serialization.IXmlSerializable.GetSchema 'Page 145 -> not implement
			Return Nothing
		End Function
		Public Sub ReadXml(reader As System.Xml.XmlReader) Implements System.Xml.Serialization.IXmlSerializable.ReadXml
			If reader Is Nothing Then
				Throw New ArgumentNullException("reader")
			End If

			' An empty wrapper element holds no entries and has no end tag, so nothing else is
			' read for it.
			reader.MoveToContent()
			Dim isEmptyElement As Boolean = reader.IsEmptyElement
			reader.ReadStartElement()
			If Not isEmptyElement Then
				Dim serial As New XmlSerializator([NameSpace], KnownTypesLocator.KnownTypes)
				HandleReadDictionary(serial.ReadXml(reader))
				If reader.IsEmptyElement = False Then
					reader.ReadEndElement()
				End If
			End If
		End Sub
		''' <summary>
		''' Load Information from XMl data, but it is always possible the retrive the information from the device.
		''' </summary>
		Protected Overridable Sub HandleReadDictionary(ByVal dictionary As XmlElementDictionary)

			If dictionary Is Nothing Then
				Throw New ArgumentNullException("dictionary")
			End If

			' Keys that are missing leave the current values unchanged.
			If dictionary.ContainsKey("DeviceInformation") Then
				_deviceInformation = DirectCast(dictionary("DeviceInformation"), DeviceConcreteInformation)
			End If

			If dictionary.ContainsKey("DeviceTypeInternal") Then
				DeviceTypeInternal = DirectCast(dictionary("DeviceTypeInternal"), DeviceType)
			End If

			' Read after DeviceTypeInternal, so it wins when both are present; WriteXml writes
			' only this key.
			If dictionary.ContainsKey("DeviceType") Then
				DeviceTypeInternal = DirectCast(dictionary("DeviceType"), DeviceType)
			End If

		End Sub

		Public Sub WriteXml(writer As System.Xml.XmlWriter) Implements System.Xml.Serialization.IXmlSerializable.WriteXml

			Dim serial As New XmlSerializator([NameSpace], KnownTypesLocator.KnownTypes)
			Dim dictionary As New XmlElementDictionary()
			AddToWriteDictionary(dictionary)
			serial.WriteXml(writer, dictionary)

		End Sub

		Protected Overridable Sub AddToWriteDictionary(ByVal dictionary As XmlElementDictionary)

			If dictionary Is Nothing Then
				Throw New ArgumentNullException("dictionary")
			End If

			' Null values are not written, so reading the XML back keeps the existing values for
			' them.
			If DeviceInformation IsNot Nothing Then
				dictionary.Add("DeviceInformation", DeviceInformation)
			End If

			If DeviceTypeInternal IsNot Nothing Then
				dictionary.Add("DeviceType", DeviceTypeInternal)
			End If

		End Sub

#End Region ' Serialization


#Region "Dispose"

		Private _isDisposed As Boolean

		Protected ReadOnly Property IsDisposed As Boolean
			Get
				Return _isDisposed
			End Get
		End Property

#Disable Warning
		''' <summary>
		''' _isDisposed is set on every call, including repeated ones; derived types can check
		''' IsDisposed. The base class has nothing of its own to release.
		''' </summary>
		Protected Overridable Sub Dispose(disposing As Boolean)
			If Not _isDisposed Then
#Enable Warning
				' Code to dispose the object.

			End If
			_isDisposed = True
		End Sub

#Disable Warning
		Public Sub Dispose() Implements IDisposable.Dispose
#Enable Warning
			' The Dispose() method calls Dispose(Boolean) and is able to serve as 
			' both IDisposable implementation and overridable implementation of 
			' abstract Dispose() within derived types.
			' This allows for the possibility to call "Dispose()" in subclasses on
			' the most derived level. Otherwise you would have to know what 
			' level of Dispose is overridden to, in order to call that method.
			Dispose(True)    ' pass True for disposing first Finalize will not be called
			GC.SuppressFinalize(Me)
		End Sub

#End Region ' Dispose

	End Class

End Namespace
