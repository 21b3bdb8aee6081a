' Part of a small stand-in for the maker's own serialization library
' (Obdedex.BuildingBlocks.Serializator), which no package registry serves. It records the runtime
' type of every value XmlSerializator writes, because this project cannot reference the types it
' serializes.
Imports System.Runtime.Serialization
Imports System.Xml

Namespace Obdedex.BuildingBlocks.Serializator

    ''' <summary>
    ''' Names every type that needs a type attribute (i:type) by its assembly-qualified name, so a
    ''' value reads back as the same type without being registered as a known type. Names in other
    ''' namespaces (e.g. written by another serializer) go to the known-type resolver.
    ''' </summary>
    Friend Class AssemblyQualifiedNameResolver
        Inherits DataContractResolver

        ''' <summary>
        ''' The namespace of the type names this resolver writes.
        ''' </summary>
        Friend Const ClrTypeNamespace As String = "urn:clr-assembly-qualified-name"

        Public Overrides Function TryResolveType(ByVal type As Type, ByVal declaredType As Type, ByVal knownTypeResolver As DataContractResolver, ByRef typeName As XmlDictionaryString, ByRef typeNamespace As XmlDictionaryString) As Boolean
            Dim dictionary As New XmlDictionary()
            ' Encoded, because an assembly-qualified name holds characters a QName must not.
            typeName = dictionary.Add(XmlConvert.EncodeLocalName(type.AssemblyQualifiedName))
            typeNamespace = dictionary.Add(ClrTypeNamespace)
            Return True
        End Function

        Public Overrides Function ResolveName(ByVal typeName As String, ByVal typeNamespace As String, ByVal declaredType As Type, ByVal knownTypeResolver As DataContractResolver) As Type
            If typeNamespace = ClrTypeNamespace Then
                ' A recorded type that cannot be loaded fails the read.
                Return Type.GetType(XmlConvert.DecodeName(typeName), True)
            End If
            Return knownTypeResolver.ResolveName(typeName, typeNamespace, declaredType, Nothing)
        End Function

    End Class

End Namespace
