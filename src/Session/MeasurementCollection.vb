Imports System.Runtime.Serialization
Imports System.IO
Imports System.Xml

Namespace Obdedex.MeasurementFramework.Session

    ''' <summary>
    ''' See <see cref="Measurement.SingleMeasurement"/> for a complete description of the measurement attributes.
    ''' </summary>
    <DataContract(Name:="MeasurementCollection", [Namespace]:="http://ns.obdedex.de/MMF/")>
    Public Class MeasurementCollection : Implements IDisposable, ICloneable
        ''' <summary>
        ''' Written first (Order 1), ahead of the measurements (Order 10). The constructor sets it
        ''' to 1; on deserialization the value comes from the file.
        ''' </summary>
        <DataMember(Order:=1)>
        Private Property MeasurementCollectionVersion As Integer
        Private _items As SingleMeasurementObservableCollection

        Public Event CollectionChanged As System.EventHandler(Of System.Collections.Specialized.NotifyCollectionChangedEventArgs)
        Public Event ResultInAnyMeasurementItemChanged As System.EventHandler

        <DataMember(Name:="Measurements", Order:=10)>
        Public Property Items As SingleMeasurementObservableCollection
            Get
                Return _items
            End Get

            Private Set(value As SingleMeasurementObservableCollection)
                ' Detaching from the old collection before attaching to the new one stops the old
                ' collection's events from reaching this instance. Deserialization also assigns
                ' through this setter, which is how handlers get attached when the constructor
                ' does not run.
                RemoveEventHandler()
                _items = value
                AddEventHandler()
            End Set
        End Property

        Private Sub AddEventHandler()
            If _items IsNot Nothing Then
                AddHandler _items.CollectionChanged, AddressOf ItemsCollectionChanged
                AddHandler _items.ResultInAnyMeasurementItemChanged, AddressOf OnItemInAnyMeasurementChanged
            End If
        End Sub

        Private Sub RemoveEventHandler()
            If _items IsNot Nothing Then
                RemoveHandler _items.CollectionChanged, AddressOf ItemsCollectionChanged
                RemoveHandler _items.ResultInAnyMeasurementItemChanged, AddressOf OnItemInAnyMeasurementChanged
            End If
        End Sub

        ''' <summary>
        ''' Creates a new empty measurement collection.
        ''' </summary>
        Public Sub New()
            _items = New SingleMeasurementObservableCollection(Me)
            Me.MeasurementCollectionVersion = 1
            AddEventHandler()
        End Sub

#Disable Warning CA1303 ' Do not pass literals as localized parameters
        Friend Sub ToXmlFile(ByVal fileName As String)
            Me.ToXmlFile(New System.IO.Abstractions.FileSystem, fileName)
        End Sub

        Friend Sub ToXmlFile(ByVal fileSystem As System.IO.Abstractions.IFileSystem, ByVal fileName As String)
            Using s As Stream = fileSystem.File.Open(fileName, FileMode.Create)
                SerializeTo(s)
            End Using
        End Sub

        Friend Function ToXml() As Stream
            ' The returned stream is positioned at its end, so the caller must rewind it before
            ' reading. XmlWriterSettings leaves CloseOutput False, so disposing the writer does
            ' not close it.
            ToXml = New MemoryStream()
            SerializeTo(ToXml)
        End Function

        Private Sub SerializeTo(ByVal s As Stream)
            Dim serializer As DataContractSerializer
            Dim settings As New XmlWriterSettings() With {.Indent = True, .NamespaceHandling = NamespaceHandling.OmitDuplicates, .OmitXmlDeclaration = True}

            ' The known types must be registered before the serializer is created, because it
            ' receives the list when constructed.
            AddKnownTypes()
            Using writer As XmlWriter = XmlWriter.Create(s, settings)
                ' The constructor arguments must match those in FromXml (no item limit, extension
                ' data kept, no object references, same resolver), or files written here may not
                ' read back.
                serializer = New DataContractSerializer(GetType(MeasurementCollection), KnownTypesLocator.KnownTypes, Integer.MaxValue, False, False, Nothing, New Common.ContractResolver)
                serializer.WriteObject(writer, Me)
            End Using
        End Sub

        ''' <summary>
        ''' Creates a new instance from a xml file.
        ''' </summary>
        ''' <param name="fileName">The file from which the measurement collection should be read.</param>
        ''' <exception cref="SystemException">The file does not exist or another IO error occurred.</exception>
        Friend Shared Function FromXmlFile(ByVal fileName As String) As MeasurementCollection
            Return FromXmlFile(New System.IO.Abstractions.FileSystem, fileName)
        End Function

#Enable Warning CA1303 ' Do not pass literals as localized parameters

        ''' <summary>
        ''' Creates a new instance from a xml file.
        ''' </summary>
        ''' <param name="fileName">The file from which the measurement collection should be read.</param>
        ''' <exception cref="SystemException">The file does not exist or another IO error occurred.</exception>
        Friend Shared Function FromXmlFile(ByVal fileSystem As System.IO.Abstractions.IFileSystem, ByVal fileName As String) As MeasurementCollection
            Using s As Stream = fileSystem.File.OpenRead(fileName)
                Return FromXml(s)
            End Using
        End Function

        ''' <summary>
        ''' Creates a new instance from a stream.
        ''' </summary>
        ''' <param name="stream">The stream from which the measurement collection is serialized.</param>
        Public Shared Function FromXml(ByVal stream As Stream) As MeasurementCollection
            Dim serializer As DataContractSerializer

            AddKnownTypes()
            ' The writer sets no limits, so the reader takes the maximum quotas and reads every
            ' document SerializeTo writes.
            Using reader As XmlDictionaryReader = XmlDictionaryReader.CreateTextReader(stream, XmlDictionaryReaderQuotas.Max)
                serializer = New DataContractSerializer(GetType(MeasurementCollection), KnownTypesLocator.KnownTypes, Integer.MaxValue, False, False, Nothing, New Common.ContractResolver)
                ' verifyObjectName is True, so the root element must be the MeasurementCollection
                ' contract in its namespace.
                Return DirectCast(serializer.ReadObject(reader, True), MeasurementCollection)
            End Using
        End Function


        Private Shared Sub AddKnownTypes()
            KnownTypesLocator.AddKnownType(GetType(Types.ItemTypeCategory))
            KnownTypesLocator.AddKnownType(GetType(Types.ItemTypeCategory))
        End Sub

        Public Shadows Function Clone() As Object Implements System.ICloneable.Clone
            ' Shallow copy: the new items collection has the clone as its parent but holds the
            ' same SingleMeasurement objects. MemberwiseClone also copies the event fields, so the
            ' clone starts with the original's subscribers. The clone listens to its own items
            ' collection from then on.
            Dim result As MeasurementCollection = DirectCast(Me.MemberwiseClone(), MeasurementCollection)

            result._items = New SingleMeasurementObservableCollection(result)
            result._items.AddRange(Me.Items)
            result.AddEventHandler()
            Return result
        End Function

        <OnDeserialized()>
        Private Sub OnDeserialized(ByVal context As System.Runtime.Serialization.StreamingContext)
            ' The constructor does not run during deserialization, so the parent link and
            ' hierarchical indices are restored here.
            _items.Parent = Me
            _items.OnDeserialized(context)
            UpdateHierarchicalIndieces()
        End Sub

        ''' <summary>
        ''' When the items collection changed, the <see cref="IMeasurement.HierarchicalIndex"/>
        ''' indieces of the measurements might have changed too. Therefore the values are updated and
        ''' the parent collection changed event is raised.
        ''' </summary>
        ''' <param name="e"></param>
        ''' <remarks></remarks>
        Private Sub ItemsCollectionChanged(sender As Object, e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
            ' Indices are rebuilt before the event is raised, so listeners already see the updated
            ' HierarchicalIndex values.
            UpdateHierarchicalIndieces()
            RaiseEvent CollectionChanged(sender, e)
        End Sub

        ''' <summary>
        ''' Update the <see cref="IMeasurement.HierarchicalIndex"/>
        ''' of all measurements.
        ''' </summary>
        ''' <remarks></remarks>
        Private Sub UpdateHierarchicalIndieces()
            HierarchicalIndexBuilder.BuildHierarchicalIndices(Me)
        End Sub

        Private Sub OnItemInAnyMeasurementChanged(sender As Object, e As EventArgs)
            RaiseEvent ResultInAnyMeasurementItemChanged(sender, e)
        End Sub

        ' To detect redundant calls
        Private _disposedValue As Boolean
        ' IDisposable
        Protected Overridable Sub Dispose(disposing As Boolean)
            If Not Me._disposedValue Then
                If Me.Items IsNot Nothing Then
                    ' Handlers are removed first so that the Clear below does not trigger
                    ' ItemsCollectionChanged and an index rebuild on disposed measurements.
                    RemoveEventHandler()
                    For Each measurement As Measurement.SingleMeasurement In Me.Items
                        measurement.Dispose()
                    Next
                    Me.Items.Clear()
                End If
            End If
            Me._disposedValue = True
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' This code added by Visual Basic to correctly implement the disposable pattern.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub


    End Class

End Namespace
