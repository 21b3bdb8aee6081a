Imports System.Collections.ObjectModel
Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports System.Runtime.Serialization
Imports System.Text
Imports System.Xml
Imports Obdedex.MeasurementFramework.Device
Imports Obdedex.MeasurementFramework.Types
Imports Obdedex.MeasurementFramework.Values

Namespace Obdedex.MeasurementFramework.Common

    Partial Public Class ContractResolver
        Inherits DataContractResolver

#Region "Constructors"

        ''' <summary>
        ''' The list of standard assemblies must exist before any resolve call, because both the
        ''' writing side (AssemblyOfTypeIsKnown) and the reading side
        ''' (TryToGetTypeFromStandardAssemblys) consult it.
        ''' </summary>
        Public Sub New()
            MyBase.New()

            FillStandardAssemblys()

        End Sub

#End Region

#Region "DataContractSerializer (DataContractResolver)"

        ''' <summary>
        ''' Called by DataContractSerializer when writing, to choose the name and namespace written
        ''' for the runtime type of a value.
        ''' </summary>
        Public Overrides Function TryResolveType(ByVal type As Type, ByVal declaredType As Type, ByVal knownTypeResolver As DataContractResolver, ByRef typeName As XmlDictionaryString, ByRef typeNamespace As XmlDictionaryString) As Boolean

            Dim returnValue As Boolean

            'types beregistered by KnownTypeAtribute are not resolvable at this stage, known attribute registration properties are checked by the serializator

            Dim resolved As Boolean = False

            ' resolved is never set before this test, so every type goes through
            ' ResolveUnknownType and the method reports True, telling the serializer to use the
            ' names produced here.
            If resolved = False Then

                ResolveUnknownType(type, declaredType, typeName, typeNamespace)
                returnValue = True

            Else

                returnValue = resolved

            End If

            Return returnValue

        End Function

        ''' <summary>
        ''' Maps a name and namespace read from XML back to a type. The order mirrors the writing
        ''' side: first the serializer's own known-type resolver, then names in [Namespace] (written
        ''' for standard-assembly types), then anything else as a registered known type.
        ''' </summary>
        Public Overrides Function ResolveName(ByVal typeName As String, ByVal typeNamespace As String, ByVal declaredType As Type, ByVal knownTypeResolver As DataContractResolver) As Type

            Dim returnValue As Type

            Dim resolvedType As Type = Nothing
            If knownTypeResolver IsNot Nothing Then

                resolvedType = knownTypeResolver.ResolveName(typeName, typeNamespace, Nothing, Nothing)

            End If

            If resolvedType IsNot Nothing Then

                returnValue = resolvedType

            ElseIf typeNamespace = [Namespace] Then

                returnValue = ResolveUnknownName(typeName, typeNamespace, declaredType)

            Else

                returnValue = ResolveCommonName(typeName, typeNamespace)

            End If

            Return returnValue

        End Function

        ''' <summary>
        ''' There are two naming schemes. Types from a standard assembly share the single namespace
        ''' [Namespace] and get a short, root-stripped name. Any other type is named by its full
        ''' type name, inside a namespace equal to its assembly's simple name. Both parts are
        ''' XML-name encoded.
        ''' </summary>
        Private Sub ResolveUnknownType(ByVal type As Type, ByVal declaredType As Type, ByRef typeName As XmlDictionaryString, ByRef typeNamespace As XmlDictionaryString)

            Dim returnDictionary As New XmlDictionary

            ' A constructed generic type reports the assembly of its generic definition. A
            ' standard generic closed over a framework type takes this branch, while a framework
            ' generic over a standard type takes the other.
            If AssemblyOfTypeIsKnown(type) Then

                typeNamespace = returnDictionary.Add([Namespace])
                typeName = returnDictionary.Add(GenerateKnownAssemblyTypeName(type))

            Else

                typeNamespace = returnDictionary.Add(GenerateCommonNameSpace(type))
                typeName = returnDictionary.Add(GenerateCommonTypeName(type))

            End If

        End Sub

        ''' <summary>
        ''' Names in [Namespace] are produced only by GenerateKnownAssemblyTypeName, so they are
        ''' parsed in that format.
        ''' </summary>
        Private Function ResolveUnknownName(ByVal typeName As String, ByVal typeNamespace As String, ByVal declaredType As Type) As Type

            Return ResolveStandardAssemblyName(typeName, typeNamespace)

        End Function

#End Region

#Region "DataContractSerializer (DataContractResolver) Helpers"

        ''' <summary>
        ''' Parses the hyphen-separated format written by GenerateKnownAssemblyTypeName. One part
        ''' means a non-generic type. Three parts are type, TypeName_Of and argument. Five parts add
        ''' TypeName_In and the argument's assembly. Any other count is rejected with a
        ''' FormatException whose bracketed code tells which check failed.
        ''' </summary>
        Private Function ResolveStandardAssemblyName(ByVal typeName As String, ByVal typeNamespace As String) As Type

            Dim returnValue As Type

            Dim typeNameDecoded As String = Decode(typeName)
            ' The whole name is decoded before splitting, because the writer joined the parts
            ' first and encoded the result as one name.
            Dim typeNameElements As String() = typeNameDecoded.Split(New Char() {"-"c})
            If typeNameElements.Count = 0 Then

                Throw New System.FormatException(String.Format(CultureInfo.InvariantCulture, "The name {0} in namespace {1} can not be resolved to a type (0).", typeName, typeNamespace))

            ElseIf typeNameElements.Count = 1 Then

                Dim itemTypeName As String = typeNameElements(0)

                returnValue = TryToGetTypeFromStandardAssemblys(itemTypeName)

            ElseIf typeNameElements.Count = 3 Then

                ' The middle part must be the TypeName_Of marker placed there by the writer.
                If typeNameElements(1) <> TypeName_Of Then

                    Throw New System.FormatException(String.Format(CultureInfo.InvariantCulture, "The name {0} in namespace {1} can not be resolved to a type (3).", typeName, typeNamespace))

                End If

                ' The writer removed the two-character arity suffix from the definition name, so
                ' OneArgumentGenericNamePostfix is appended to rebuild a name Type.GetType can
                ' find.
                Dim itemTypeNameGeneric As String = typeNameElements(0) + OneArgumentGenericNamePostfix
                Dim itemGenericTypeName As String = typeNameElements(2)

                returnValue = TryToGetTypeFromStandardAssemblys(itemTypeNameGeneric, itemGenericTypeName)

            ElseIf typeNameElements.Count = 5 Then

                If typeNameElements(1) <> TypeName_Of Then

                    Throw New System.FormatException(String.Format(CultureInfo.InvariantCulture, "The name {0} in namespace {1} can not be resolved to a type (5a).", typeName, typeNamespace))

                End If

                If typeNameElements(3) <> TypeName_In Then

                    Throw New System.FormatException(String.Format(CultureInfo.InvariantCulture, "The name {0} in namespace {1} can not be resolved to a type (5b).", typeName, typeNamespace))

                End If

                Dim itemTypeNameGeneric As String = typeNameElements(0) + OneArgumentGenericNamePostfix
                Dim itemGenericTypeName As String = typeNameElements(2)
                Dim itemAssemblyName As String = typeNameElements(4)

                ' The assembly goes in the middle parameter, between type name and argument name.
                returnValue = TryToGetTypeFromStandardAssemblys(itemTypeNameGeneric, itemAssemblyName, itemGenericTypeName)

            Else

                Throw New System.FormatException(String.Format(CultureInfo.InvariantCulture, "The name '{0}' in namespace {1} can not be resolved to a type (99).", typeName, typeNamespace))

            End If

            Return returnValue

        End Function

        ''' <summary>
        ''' Returns Nothing when no registered known type matches both the decoded full name and the
        ''' encoded assembly name.
        ''' </summary>
        Private Shared Function ResolveCommonName(ByVal typeName As String, ByVal typeNamespace As String) As Type

            ' Only registered known types are resolved, matched by the name and namespace written for them.
            Return Session.KnownTypesLocator.KnownTypes.FirstOrDefault(Function(t) t.FullName = Decode(typeName) AndAlso GenerateCommonNameSpace(t) = typeNamespace)

        End Function

        ''' <summary>
        ''' Uses the full name including the namespace, so ResolveCommonName can compare it with
        ''' FullName after decoding.
        ''' </summary>
        Private Shared Function GenerateCommonTypeName(ByVal type As Type) As String

            Return Encode(type.FullName)

        End Function

        ''' <summary>
        ''' Writes a non-generic type's full name with the leading NamespaceMMFRoot and its dot
        ''' removed; other names are kept whole. For example, if NamespaceMMFRoot were "R",
        ''' "R.Values.Meter" would become "Values.Meter". TryToGetTypeFromStandardAssemblys re-adds
        ''' the root when a lookup without it fails.
        ''' </summary>
        Private Shared Function GenerateKnownAssemblyTypeName(ByVal type As Type) As String

            Dim returnValue As New StringBuilder

            If type.IsGenericType Then

                GenerateGenericKnownAssemblyTypeName(type, returnValue)

            Else

                Dim typeName As String = type.FullName
                Dim namespaceTemp As String = ""
                ' Requiring at least one character after the root and its dot keeps the Substring
                ' below within the string.
                If typeName.Length > NamespaceMMFRoot.Length + 1 Then

                    namespaceTemp = typeName.Substring(0, NamespaceMMFRoot.Length)

                End If

                If namespaceTemp = NamespaceMMFRoot Then

                    returnValue.Append(typeName.Substring(namespaceTemp.Length + 1))

                Else

                    returnValue.Append(typeName)

                End If

            End If

            Return Encode(returnValue.ToString)

        End Function

        ''' <summary>
        ''' Appends the definition's namespace and name, then TypeName_Of, then the argument's
        ''' namespace-qualified name, all joined by "-". Unless the argument's assembly is
        ''' AssemblyName_Mscorlib, it also appends TypeName_In and an assembly name as a fifth part.
        ''' </summary>
        Private Shared Sub GenerateGenericKnownAssemblyTypeName(ByVal type As Type, ByVal returnValue As StringBuilder)

            Dim arguments As Type() = type.GetGenericArguments()
            ' ResolveStandardAssemblyName understands only one argument, so other arities are
            ' refused here rather than written in a form that cannot be read back.
            If arguments.Count <> 1 Then

                Throw New System.NotSupportedException("Only generic types with one argument are supported.")

            End If

            returnValue.Append(type.Namespace)
            returnValue.Append(".")
            ' Drops the arity suffix of a one-argument generic definition name; for example
            ' "Box`1" becomes "Box".
            returnValue.Append(type.Name.Substring(0, type.Name.Length - 2))
            returnValue.Append("-")
            returnValue.Append(TypeName_Of)
            returnValue.Append("-")
            returnValue.Append(arguments.First.Namespace)
            returnValue.Append(".")
            returnValue.Append(arguments.First.Name)

            Dim genericAssemblyName As String = arguments.First.Assembly.GetName.FullName
            Dim genericAssemblyNameShort As String = arguments.First.Assembly.GetName.Name
            ' Compares against the full display name, so only an exact match leaves out the
            ' assembly part.
            If genericAssemblyName <> AssemblyName_Mscorlib Then

                returnValue.Append("-")
                returnValue.Append(TypeName_In)
                returnValue.Append("-")

                ' If the argument's assembly loads by its simple name alone, the shorter name is
                ' written. A FileNotFoundException falls back to the full name with version and
                ' key data, while other load failures propagate.
                Dim genericAssemblyNameTemp As New AssemblyName(genericAssemblyNameShort)

                Try

                    If Assembly.Load(genericAssemblyNameTemp) IsNot Nothing Then

                        returnValue.Append(genericAssemblyNameShort)

                    End If

                Catch exception As FileNotFoundException

                    returnValue.Append(genericAssemblyName)

                End Try

            End If

        End Sub

        ''' <summary>
        ''' The encoded assembly simple name serves as the namespace, and ResolveCommonName compares
        ''' against this same value.
        ''' </summary>
        Private Shared Function GenerateCommonNameSpace(ByVal type As Type) As String

            Return Encode(type.Assembly.GetName().Name)

        End Function

        ''' <summary>
        ''' XmlConvert.EncodeName escapes characters not allowed in XML names, such as the backtick
        ''' and brackets in generic full names, as _xHHHH_ sequences; Decode reverses it.
        ''' </summary>
        Private Shared Function Encode(ByVal value As String) As String

            Return XmlConvert.EncodeName(value)

        End Function

        Private Shared Function Decode(ByVal value As String) As String

            Return XmlConvert.DecodeName(value)

        End Function

        ''' <summary>
        ''' Membership is tested against the Assembly instances in the list filled by
        ''' FillStandardAssemblys.
        ''' </summary>
        Private Function AssemblyOfTypeIsKnown(ByVal type As Type) As Boolean

            If _standardAssemblys.Contains(type.Assembly) Then

                Return True

            Else

                Return False

            End If

        End Function

        ''' <summary>
        ''' Adds three assemblies, each found from one type, in this order, and lookups try them in
        ''' the same order. If two of these types share an assembly, it is listed twice, which only
        ''' repeats a lookup.
        ''' </summary>
        Private Sub FillStandardAssemblys()

            _standardAssemblys = New Collection(Of System.Reflection.Assembly)
            _standardAssemblys.Add(System.Reflection.Assembly.GetAssembly(GetType(Device.MeasurementDevice)))
            _standardAssemblys.Add(System.Reflection.Assembly.GetAssembly(GetType(Types.MeasurementItemIdentifierTriple)))
            _standardAssemblys.Add(System.Reflection.Assembly.GetAssembly(GetType(Values.ValueBase)))

        End Sub

        Private Function TryToGetTypeFromStandardAssemblys(ByVal typeName As String) As Type

            Return TryToGetTypeFromStandardAssemblys(typeName, Nothing, Nothing)

        End Function

        Private Function TryToGetTypeFromStandardAssemblys(ByVal typeName As String, ByVal genericTypeName As String) As Type

            Return TryToGetTypeFromStandardAssemblys(typeName, Nothing, genericTypeName)

        End Function

        ''' <summary>
        ''' For each standard assembly, tries the name as given, then with NamespaceMMFRoot and a
        ''' dot in front, undoing the stripping done by GenerateKnownAssemblyTypeName. Type.GetType
        ''' returns Nothing on a miss, so the loop moves on; when every attempt misses, a
        ''' TypeLoadException is thrown instead of returning Nothing.
        ''' </summary>
        Private Function TryToGetTypeFromStandardAssemblys(ByVal typeName As String, ByVal genericAssemblyName As String, ByVal genericTypeName As String) As Type

            '1 - try in loaded assemblies
            For Each itemStandardAssembly As Assembly In _standardAssemblys

                Dim assemblyName As String = itemStandardAssembly.FullName

                Dim valueType As Type = Type.GetType(GetAssemblyString(typeName, genericTypeName, assemblyName, genericAssemblyName))
                If valueType IsNot Nothing Then

                    Return valueType

                End If

                valueType = Type.GetType(GetAssemblyString(NamespaceMMFRoot + "." + typeName, genericTypeName, assemblyName, genericAssemblyName))
                If valueType IsNot Nothing Then

                    Return valueType

                End If

            Next

            Throw New System.TypeLoadException(String.Format(CultureInfo.InvariantCulture, "The type for {0} could not be found in standard assemblies.", typeName))

        End Function

        ''' <summary>
        ''' Builds an assembly-qualified name for Type.GetType. For example, "Values.Meter" with
        ''' assembly "Asm" gives "Values.Meter, Asm". For generic types, the argument goes in double
        ''' brackets, optionally with its own assembly after a comma, as in "T[[G,GA]], A".
        ''' </summary>
        Private Shared Function GetAssemblyString(ByVal typeName As String, ByVal genericTypeName As String, ByVal assemblyName As String, ByVal genericAssemblyName As String) As String

            If String.IsNullOrEmpty(genericTypeName) Then

                Return typeName & ", " & assemblyName

            ElseIf Not String.IsNullOrEmpty(genericAssemblyName) Then

                Return typeName & "[[" & genericTypeName & "," & genericAssemblyName & "]], " & assemblyName

            Else

                ' With no assembly for the argument, Type.GetType looks for it in the calling
                ' assembly and mscorlib. This fits the writer leaving the assembly out only for
                ' AssemblyName_Mscorlib.
                Return typeName & "[[" & genericTypeName & "]], " & assemblyName

            End If

        End Function

#End Region

#Region "Properties"

        ''' <summary>
        ''' Filled once in the constructor and only read afterwards, by both the writing and the
        ''' reading paths.
        ''' </summary>
        Private _standardAssemblys As Collection(Of Assembly)

#End Region

    End Class

End Namespace
