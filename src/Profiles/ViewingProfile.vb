' Defines a viewing profile, a named profile identified by a Guid with a row and column count and
' an ordered list of measurement item identifier triples, plus an observable collection of such
' profiles. The triples live in a mutable inner collection, which the DataContract serializer
' persists and callers see only through a read-only wrapper. Any change to the inner list is
' re-raised as a PropertyChanged for Items. Profiles compare and hash by type and Id, and can be
' read from or written to XML files. Deserialization rebuilds the wrapper and handler, and Dispose
' detaches and drops them.
Imports System.IO
Imports Obdedex.MeasurementFramework.Types
Imports System.IO.Abstractions
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Runtime.Serialization
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports System.Runtime.CompilerServices
Imports Obdedex.MeasurementFramework.Common
Imports Obdedex.MeasurementFramework.Session

Namespace Obdedex.MeasurementFramework.Profiles

''' <summary>
''' Reference tracking is on, so a profile referenced more than once is written once and shared
''' again when read back; the known types let derived profiles round-trip.
''' </summary>
<CollectionDataContract(IsReference:=True, Namespace:="http://ns.obdedex.de/MMF/", Name:="ViewingProfileCollection")>
<KnownType(GetType(AutoProfile))>
<KnownType(GetType(ViewingProfile))>
<KnownType(GetType(CustomProfile))>
Public Class ViewingProfileCollection
    Inherits System.Collections.ObjectModel.ObservableCollection(Of ViewingProfile)

    Private ReadOnly _readonlyViewingProfiles As System.Collections.ObjectModel.ReadOnlyObservableCollection(Of ViewingProfile)

    Public Sub New()
        ' The wrapper is built once over this collection itself, so it reflects each later add or
        ' remove without being refreshed.
        _readonlyViewingProfiles = New System.Collections.ObjectModel.ReadOnlyObservableCollection(Of ViewingProfile)(Me)
    End Sub

    ''' <summary>
    ''' collection of profiles which are exposed to outside world as <see cref="ReadOnlyObservableCollection">ReadOnlyObservableCollection</see>.
    ''' </summary>
    <IgnoreDataMember>
    Public ReadOnly Property ObservableViewingProfiles As System.Collections.ObjectModel.ReadOnlyObservableCollection(Of ViewingProfile)
        Get
            Return _readonlyViewingProfiles
        End Get
    End Property

End Class

<Serializable()>
<DataContract([Namespace]:="http://ns.obdedex.de/MMF/", Name:="ViewingProfile")>
<KnownType(GetType(AutoProfile))>
<KnownType(GetType(CustomProfile))>
Public Class ViewingProfile
    Implements INotifyPropertyChanged, IDisposable

    Public Const PropertyChangedIdentifierItems As String = "Items"

    Sub New()
        Me.New(New ViewingProfileData(String.Empty))
    End Sub

    Sub New(data As ViewingProfileData)
        ' Id is a Guid, so comparing it to Nothing tests for Guid.Empty; an empty Id is refused
        ' because equality and hashing rest on it.
        If data.Id = Nothing Then Throw New ArgumentNullException("data", "Id is empty")
        If data.Items Is Nothing Then Throw New ArgumentNullException("data", "Items are nothing")

        _id = data.Id
        _name = data.Name
        _rows = data.RowCount
        _columns = data.ColumnCount

        ' The caller's collection is used as is, not copied, so later changes made through
        ' data.Items also show up in Items and raise notifications.
        _internalItems = data.Items
        _readOnlyItems = New ReadOnlyObservableCollection(Of MeasurementItemIdentifierTriple)(_internalItems)
        ' Each change to the inner list surfaces as a PropertyChanged named by
        ' PropertyChangedIdentifierItems.
        AddHandler _internalItems.CollectionChanged, AddressOf ItemsCollectionChanged
    End Sub

    Sub New(name As String)
        Me.New(New ViewingProfileData(name))
    End Sub

    Public Shared Function FromXmlFile(fileName As String) As ViewingProfile
        Using stream As New System.IO.FileStream(fileName, FileMode.Open)
            Dim xmlFileReader As XmlDictionaryReader = XmlDictionaryReader.CreateTextReader(stream, New XmlDictionaryReaderQuotas())
            Dim serializer = New DataContractSerializer(GetType(ViewingProfile), KnownTypesLocator.KnownTypes)
            ' Passing True makes the reader verify that the root element matches the
            ' ViewingProfile contract name and namespace; FileMode.Open throws if the file does
            ' not exist.
            FromXmlFile = CType(serializer.ReadObject(xmlFileReader, True), ViewingProfile)
        End Using
    End Function

    Public Sub ToXmlFile(fileName As String)
        ' FileMode.Create overwrites any existing file of that name.
        Using stream As New System.IO.FileStream(fileName, FileMode.Create)
            Dim serializer = New DataContractSerializer(GetType(ViewingProfile), KnownTypesLocator.KnownTypes)
            serializer.WriteObject(stream, Me)
        End Using
    End Sub

    Private _id As Guid
    Private _name As String

    ''' <summary>
    ''' The Order values fix the element order in the XML as Name, Id, InternalItems, Rows, Columns.
    ''' </summary>
    <DataMember(Order:=2)>
    Public Property Id As Guid
        Get
            Return _id
        End Get
        Private Set(value As Guid)
            _id = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Id)))
        End Set
    End Property

    <DataMember(Order:=1)>
    Public Property Name As String
        Get
            Return _name
        End Get
        Set(value As String)
            _name = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Name)))
        End Set
    End Property

    <IgnoreDataMember>
    Public ReadOnly Property Items As ReadOnlyObservableCollection(Of MeasurementItemIdentifierTriple)
        Get
            Return _readOnlyItems
        End Get
    End Property

    ''' <summary>
    ''' Note: This collection needs to be a list that (1) is XML serializable, (2) allows for non triple semantic (no map with unique key possible)
    ''' </summary>
    <DataMember(Order:=3)>
    Protected Property InternalItems As ObservableCollectionAddRange(Of MeasurementItemIdentifierTriple)
        Get
            Return _internalItems
        End Get
        Private Set(value As ObservableCollectionAddRange(Of MeasurementItemIdentifierTriple))
            _internalItems = value
        End Set
    End Property
    ''' <summary>
    ''' The field itself is excluded from serialization; the items travel through the InternalItems
    ''' property, whose private setter the serializer uses when reading.
    ''' </summary>
    <NonSerialized>
    <IgnoreDataMember>
    Private _internalItems As ObservableCollectionAddRange(Of MeasurementItemIdentifierTriple)
    Private _readOnlyItems As ReadOnlyObservableCollection(Of MeasurementItemIdentifierTriple)

    ''' <summary>
    ''' The constructor overwrites these defaults from the data, and deserialization runs neither
    ''' constructors nor field initializers, so the defaults do not apply there either.
    ''' </summary>
    Private _rows As Integer = 2

    Private _columns As Integer = 2

    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    <DataMember(Order:=4)>
    Public Property Rows As Integer
        Get
            Return _rows
        End Get
        Protected Set(value As Integer)
            ' Assigning an equal value raises no notification.
            If (value <> _rows) Then
                _rows = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Rows)))
            End If
        End Set
    End Property

    <DataMember(Order:=5)>
    Public Property Columns As Integer
        Get
            Return _columns
        End Get
        Protected Set(value As Integer)
            If (value <> _columns) Then
                _columns = value
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Columns)))
            End If
        End Set
    End Property

    Public Overrides Function GetHashCode() As Integer
        Return Id.GetHashCode()
    End Function

    ''' <summary>
    ''' Equality needs the exact same runtime type and the same Id, so a derived instance never
    ''' equals a base instance with the same Id; GetHashCode uses the same Id, keeping hashing
    ''' consistent with this.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        If obj Is Nothing Then
            Equals = False
        ElseIf obj.GetType() IsNot Me.GetType() Then
            Equals = False
        ElseIf DirectCast(obj, ViewingProfile).Id = Id Then
            Equals = True
        Else
            Equals = False
        End If
    End Function

    ''' <summary>
    ''' The DataContract serializer bypasses constructors, so the read-only wrapper and the change
    ''' handler that New sets up must be recreated here over the deserialized inner list.
    ''' </summary>
    <OnDeserialized()>
    Private Sub OnDeserialized(context As StreamingContext)
        ' hook up readonly collection accordingly to deserialized (accessible) collection
        _readOnlyItems = New ReadOnlyObservableCollection(Of MeasurementItemIdentifierTriple)(_internalItems)
        AddHandler _internalItems.CollectionChanged, AddressOf ItemsCollectionChanged
    End Sub

    Private Sub ItemsCollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(PropertyChangedIdentifierItems))
    End Sub

    Private _isDisposed As Boolean

    ''' <summary>
    ''' Removes all links to the outside, making this instance ready for GC.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If _isDisposed Then Return

        ' The handler is removed only on explicit disposal; both collections are then released, so
        ' Items returns Nothing afterwards.
        If disposing AndAlso _internalItems IsNot Nothing Then
            RemoveHandler _internalItems.CollectionChanged, AddressOf ItemsCollectionChanged
        End If

        _internalItems = Nothing
        _readOnlyItems = Nothing
        _isDisposed = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
End Class

End Namespace
