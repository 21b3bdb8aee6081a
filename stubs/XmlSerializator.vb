' Small stand-in for the maker's own serialization library (Obdedex.BuildingBlocks.Serializator),
' which no package registry serves. It replaces Obdedex.BuildingBlocks.Serializator.XmlSerializator:
' named entries written as child elements of an open wrapper element and read back from it. Whether
' its format matches files written by the maker's library is unknown.
Imports System.IO
Imports System.Runtime.Serialization
Imports System.Text
Imports System.Xml
Imports System.Xml.Serialization

Namespace Obdedex.BuildingBlocks.Serializator

    ''' <summary>
    ''' Writes each entry of an <see cref="XmlElementDictionary"/> as one child element (local name =
    ''' key, namespace = the namespace given to the constructor) of the element the caller has open,
    ''' and reads such elements back. Each value goes through a DataContractSerializer that records
    ''' its runtime type (assembly-qualified), so an untyped read returns the type written, including
    ''' polymorphic members nested in it. Nothing is written as an empty element with i:nil="true".
    ''' </summary>
    Public Class XmlSerializator

        Private Const XmlSchemaInstanceNamespace As String = "http://www.w3.org/2001/XMLSchema-instance"

        Private ReadOnly _namespace As String
        Private ReadOnly _knownTypes As IEnumerable(Of Type)

        ''' <param name="ns">The namespace of the entry elements; reading skips elements in other namespaces.</param>
        ''' <param name="knownTypes">Handed to every DataContractSerializer used.</param>
        Public Sub New(ByVal ns As String, ByVal knownTypes As IEnumerable(Of Type))
            Me._namespace = ns
            Me._knownTypes = knownTypes
        End Sub

        ''' <summary>
        ''' Reads the entries with their recorded types. The reader stands after the wrapper's start
        ''' tag; it is left on the wrapper's end tag.
        ''' </summary>
        Public Function ReadXml(ByVal reader As XmlReader) As XmlElementDictionary
            Return Me.ReadXml(reader, Nothing)
        End Function

        ''' <summary>
        ''' Reads the entries; an entry named in <paramref name="types"/> is read as that type: an
        ''' IXmlSerializable type is created and reads the element itself (the recorded type is not
        ''' used), any other type through a serializer for it. The reader stands after the wrapper's
        ''' start tag; it is left on the wrapper's end tag, which the caller reads.
        ''' </summary>
        Public Function ReadXml(ByVal reader As XmlReader, ByVal types As XmlElementTypeDictionary) As XmlElementDictionary
            Dim result As New XmlElementDictionary()
            reader.MoveToContent()
            While reader.NodeType = XmlNodeType.Element
                If reader.NamespaceURI = Me._namespace Then
                    Dim key As String = reader.LocalName
                    Dim type As Type = Nothing
                    If types IsNot Nothing Then
                        types.TryGetValue(key, type)
                    End If
                    result(key) = Me.ReadEntry(reader, key, type)
                Else
                    reader.Skip()
                End If
                reader.MoveToContent()
            End While
            Return result
        End Function

        ''' <summary>
        ''' Writes one child element per entry into the element the caller has open.
        ''' </summary>
        Public Sub WriteXml(ByVal writer As XmlWriter, ByVal dictionary As XmlElementDictionary)
            For Each entry As KeyValuePair(Of String, Object) In dictionary
                If entry.Value Is Nothing Then
                    Dim prefix As String = writer.LookupPrefix(XmlSchemaInstanceNamespace)
                    writer.WriteStartElement(entry.Key, Me._namespace)
                    writer.WriteAttributeString(If(prefix, "i"), "nil", XmlSchemaInstanceNamespace, "true")
                    writer.WriteEndElement()
                Else
                    Me.WriteEntry(writer, entry.Key, entry.Value)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Serializes the value into a document of its own and copies that into the writer. Written
        ''' straight into the caller's writer, the serializer's generated namespace prefixes can
        ''' clash with those of an enclosing serializer in the same start tag.
        ''' </summary>
        Private Sub WriteEntry(ByVal writer As XmlWriter, ByVal key As String, ByVal value As Object)
            Using buffer As New MemoryStream()
                Using entryWriter As XmlDictionaryWriter = XmlDictionaryWriter.CreateTextWriter(buffer, New UTF8Encoding(False), False)
                    ' Declared as Object, so the serializer always records the runtime type.
                    Me.CreateSerializer(GetType(Object), key).WriteObject(entryWriter, value)
                End Using

                buffer.Position = 0
                Using entryReader As XmlDictionaryReader = XmlDictionaryReader.CreateTextReader(buffer, XmlDictionaryReaderQuotas.Max)
                    entryReader.MoveToContent()
                    writer.WriteNode(entryReader, True)
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Reads the entry element the reader stands on and moves past it.
        ''' </summary>
        Private Function ReadEntry(ByVal reader As XmlReader, ByVal key As String, ByVal type As Type) As Object
            If reader.GetAttribute("nil", XmlSchemaInstanceNamespace) = "true" Then
                reader.Skip()
                Return Nothing
            End If

            If type IsNot Nothing AndAlso GetType(IXmlSerializable).IsAssignableFrom(type) Then
                ' The type reads its own element, including the wrapper.
                Dim serializable = DirectCast(Activator.CreateInstance(type, True), IXmlSerializable)
                serializable.ReadXml(reader)
                Return serializable
            End If
            Return Me.CreateSerializer(If(type, GetType(Object)), key).ReadObject(reader, False)
        End Function

        Private Function CreateSerializer(ByVal type As Type, ByVal key As String) As DataContractSerializer
            Return New DataContractSerializer(type, key, Me._namespace, Me._knownTypes, Integer.MaxValue, False, False, Nothing, New AssemblyQualifiedNameResolver(Me._knownTypes))
        End Function

    End Class

End Namespace
