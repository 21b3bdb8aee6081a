' Part of a small stand-in for the maker's own serialization library
' (Obdedex.BuildingBlocks.Serializator), which no package registry serves. It records the runtime
' type of every value XmlSerializator writes, because this project cannot reference the types it
' serializes.
Imports System.Runtime.Serialization
Imports System.Xml

Namespace Obdedex.BuildingBlocks.Serializator

    ''' <summary>
    ''' Names every type that needs a type attribute (i:type) by its assembly-qualified name, so a
    ''' value reads back as the same type without being registered as a known type, as long as
    ''' IsAllowed takes it. Names in other namespaces (e.g. written by another serializer) go to the
    ''' known-type resolver.
    ''' </summary>
    Friend Class AssemblyQualifiedNameResolver
        Inherits DataContractResolver

        ''' <summary>
        ''' The namespace of the type names this resolver writes.
        ''' </summary>
        Friend Const ClrTypeNamespace As String = "urn:clr-assembly-qualified-name"

        Private ReadOnly _knownTypes As IEnumerable(Of Type)

        Friend Sub New(ByVal knownTypes As IEnumerable(Of Type))
            Me._knownTypes = knownTypes
        End Sub

        Public Overrides Function TryResolveType(ByVal type As Type, ByVal declaredType As Type, ByVal knownTypeResolver As DataContractResolver, ByRef typeName As XmlDictionaryString, ByRef typeNamespace As XmlDictionaryString) As Boolean
            Dim dictionary As New XmlDictionary()
            ' Encoded, because an assembly-qualified name holds characters a QName must not.
            typeName = dictionary.Add(XmlConvert.EncodeLocalName(type.AssemblyQualifiedName))
            typeNamespace = dictionary.Add(ClrTypeNamespace)
            Return True
        End Function

        Public Overrides Function ResolveName(ByVal typeName As String, ByVal typeNamespace As String, ByVal declaredType As Type, ByVal knownTypeResolver As DataContractResolver) As Type
            If typeNamespace = ClrTypeNamespace Then
                ' A recorded type that cannot be loaded, or that IsAllowed refuses, fails the read.
                Dim recorded As Type = Type.GetType(XmlConvert.DecodeName(typeName), True)
                If Not Me.IsAllowed(recorded) Then
                    Throw New SerializationException(String.Format("The recorded type '{0}' is not allowed; register it as a known type.", recorded.FullName))
                End If
                Return recorded
            End If
            Return knownTypeResolver.ResolveName(typeName, typeNamespace, declaredType, Nothing)
        End Function

        ''' <summary>
        ''' Only types of the Obdedex namespaces, the known types, strings, the value types of the
        ''' System namespace and the generic collections are read, with arrays and generic
        ''' arguments of those, so that a file cannot have any other type created.
        ''' </summary>
        Private Function IsAllowed(ByVal type As Type) As Boolean
            If type.IsArray Then Return Me.IsAllowed(type.GetElementType())
            If type.IsGenericType AndAlso Not type.GetGenericArguments().All(AddressOf Me.IsAllowed) Then Return False
            Return type Is GetType(String) OrElse (type.IsValueType AndAlso type.Namespace = "System") _
                OrElse type.Namespace = "System.Collections.Generic" OrElse Me._knownTypes.Contains(type) _
                OrElse (type.Namespace IsNot Nothing AndAlso type.Namespace.StartsWith("Obdedex.", StringComparison.Ordinal))
        End Function

    End Class

End Namespace
