Imports System.Globalization
Imports System.Reflection
Imports System.Resources
Imports Obdedex.MeasurementFramework.Common
Imports Obdedex.LogWrapper
Imports System.Runtime.Serialization

Namespace Obdedex.MeasurementFramework
''' <summary>
''' LabelResourceManager is a simple class that handles the loading
''' of the labels from the program resources with the use
''' of the ResourceManager
''' </summary>
<DataContract([Namespace]:="http://ns.obdedex.de/MMF/")>
Public Class LabelResourceManager
    Implements ILabelResourceManager


    ''' <summary>
    ''' Resource base names are the namespace plus "." plus one of these. Example: namespace "A.B"
    ''' gives "A.B.Labels" and "A.B.LabelsShort".
    ''' </summary>
    Private Const NameLabel As String = "Labels"
    Private Const NameLabelShort As String = "LabelsShort"
    Private Const NameLabelLong As String = "LabelsLong"
    Private Const NameLabelMatrix As String = "LabelsMatrix"
    Private Const NameDescription As String = "LabelsDescription"


    Private _label, _labelLong, _labelShort, _labelMatrix, _description As ResourceManager

    ''' <summary>
    ''' Shared by all instances. It is taken from CurrentUICulture once, when the class is first
    ''' used. Later UI culture changes apply only when Culture is set.
    ''' </summary>
    Private Shared _resourceCulture As CultureInfo = CultureInfo.CurrentUICulture
    Public Shared Property Culture() As CultureInfo
        Get
            Return _resourceCulture
        End Get
        Set(value As CultureInfo)
            _resourceCulture = value
        End Set
    End Property

    <DataMember(Name:="AssemblyName")>
    Private _assemblyName As String
    <DataMember(Name:="NameSpace")>
    Private ReadOnly _nameSpace As String

    Private _assembly As Assembly

    ''' <summary>
    ''' Shared caches. Assemblies are keyed by name, and ResourceManager sets by assembly and
    ''' namespace, so every manager for one namespace uses the same set.
    ''' </summary>
    Private Shared _assemblyCache As Dictionary(Of String, Assembly)
    Private Shared _resourceManagerForCaches As Dictionary(Of Tuple(Of Assembly, String), ResourceManagerForCache)

    ''' <summary>
    ''' Never returns Nothing. A missing label is logged as an error and the identifier is returned
    ''' in upper case.
    ''' </summary>
    Default Public ReadOnly Property Label(ByVal identifier As String) As String Implements ILabelResourceManager.Item
        Get
            Dim labelText As String = GetString(_label, identifier)
            If labelText Is Nothing Then
                Log.[Error]("Could not find the label for identifier " & identifier)
                Return identifier.ToUpper()
            Else
                Return labelText
            End If
        End Get
    End Property

    ''' <summary>
    ''' Returns the LabelShort for the Identifier.
    ''' If no LabelShort was found in the resources a Label will be returned.
    ''' </summary>
    Public ReadOnly Property LabelShort(ByVal identifier As String) As String Implements ILabelResourceManager.LabelShort
        Get
            ' Falls back to Label, and so finally to the upper-cased identifier.
            Dim labelShortText As String = GetString(_labelShort, identifier)
            If labelShortText Is Nothing Then
                Return Label(identifier)
            Else
                Return labelShortText
            End If
        End Get
    End Property

    ''' <summary>
    ''' Returns the LabelLong for the Identifier.
    ''' If no LabelLong was found in the resources a Label will be returned.
    ''' </summary>
    Public ReadOnly Property LabelLong(ByVal identifier As String) As String Implements ILabelResourceManager.LabelLong
        Get
            Dim labelLongText As String = GetString(_labelLong, identifier)
            If labelLongText Is Nothing Then
                Return Label(identifier)
            Else
                Return labelLongText
            End If
        End Get
    End Property

    ''' <summary>
    ''' Returns the LabelMatrix for the Identifier.
    ''' If no LabelMatrix was found in the resources an empty string will be returned.
    ''' </summary>
    Public ReadOnly Property LabelMatrix(ByVal identifier As String) As String Implements ILabelResourceManager.LabelMatrix
        Get
            ' Falls back to an empty string and logs nothing. Description behaves the same.
            Dim labelMatrixText As String = GetString(_labelMatrix, identifier)
            If labelMatrixText Is Nothing Then
                Return String.Empty
            Else
                Return labelMatrixText
            End If
        End Get
    End Property

    Public ReadOnly Property Description(ByVal identifier As String) As String Implements ILabelResourceManager.Description
        Get
            Dim descriptionText As String = GetString(_description, identifier)
            If descriptionText Is Nothing Then
                Return String.Empty
            Else
                Return descriptionText
            End If
        End Get
    End Property

    ''' <summary>
    ''' Returns the LabelResource for an Identifier.
    ''' </summary>
    Public ReadOnly Property LabelResource(ByVal identifier As String) As LabelResource Implements ILabelResourceManager.LabelResource
        Get
            ' Builds a new LabelResource on each call. Instances for the same identifier are
            ' equal.
            Return New LabelResource(identifier, Me)
        End Get
    End Property

    Private Shared ReadOnly Log As Logger = New Logger("Obdedex.MeasurementFramework.LabelResourceManager")
    ''' <summary>
    ''' A missing resource file raises MissingManifestResourceException, which becomes Nothing here,
    ''' the same as a missing key. Other exceptions propagate. Lookups use the shared Culture.
    ''' </summary>
    Private Shared Function GetString(resourceManager As ResourceManager, ByVal identifier As String) As String
        Try
            Return resourceManager.GetString(identifier, _resourceCulture)
        Catch ex As MissingManifestResourceException
            Log.Debug("Could not get string for " & identifier, ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Gets the <see cref="Assembly"/> the resource file of the rootnamespace is in.
    ''' </summary>
    ''' <returns>The Assembly of the LabelResources</returns>
    Private Property Assembly() As Assembly
        Get
            Return _assembly
        End Get
        Set(value As Assembly)
            _assembly = value
            ' Setting the assembly also records its simple name. Only that name is serialized.
            _assemblyName = _assembly.GetName().Name
        End Set

    End Property

    ''' <summary>
    ''' Gets the LabelResourceManager in the namespace of a given type.
    ''' </summary>
    ''' <param name="resourcesType">Resource Type</param>
    Public Sub New(ByVal resourcesType As Type)
        If resourcesType Is Nothing Then
            Throw New ArgumentNullException(NameOf(resourcesType))
        End If

        ' The shared caches must exist before InstantiateResourceManagers reads them.
        InitFields()
        Assembly = resourcesType.Assembly
        _nameSpace = resourcesType.Namespace

        InstantiateResourceManagers()
    End Sub
    ''' <summary>
    ''' Instantiate the ResourceManagers.
    ''' The ResourceManagers are not serializable. Therefore, 
    ''' they have to be created once again after deserialisation.
    ''' </summary>
    Private Sub InstantiateResourceManagers()
        ' The first manager for an assembly and namespace creates the ResourceManagers. Later ones
        ' reuse them.
        Dim key As New Tuple(Of Assembly, String)(Assembly, _nameSpace)
        If Not _resourceManagerForCaches.ContainsKey(key) Then
            Dim resourceManagerForCache As ResourceManagerForCache = GetResourceManager(Assembly, _nameSpace)
            _resourceManagerForCaches.Add(key, resourceManagerForCache)
        End If


        Dim rMForCaches As ResourceManagerForCache = _resourceManagerForCaches(key)
        _label = rMForCaches.Label
        _labelLong = rMForCaches.LabelLong
        _labelShort = rMForCaches.LabelShort
        _labelMatrix = rMForCaches.LabelMatrix
        _description = rMForCaches.Description
    End Sub

    Private Shared Function GetResourceManager(ByVal assembly As Assembly, ByVal [nameSpace] As String) As ResourceManagerForCache
        ' ResourceManager loads nothing here. A missing resource file only shows up when GetString
        ' is called.
        Return New ResourceManagerForCache With {
        .Label = New ResourceManager([nameSpace] & "." & NameLabel, assembly),
        .LabelLong = New ResourceManager([nameSpace] & "." & NameLabelLong, assembly),
        .LabelShort = New ResourceManager([nameSpace] & "." & NameLabelShort, assembly),
        .LabelMatrix = New ResourceManager([nameSpace] & "." & NameLabelMatrix, assembly),
        .Description = New ResourceManager([nameSpace] & "." & NameDescription, assembly)
    }
    End Function


    ''' <summary>
    ''' Order matters: the caches first, then the assembly restored from its name, then the
    ''' ResourceManagers, which need that assembly.
    ''' </summary>
    <OnDeserialized()>
    Private Sub OnDeserialized(ByVal context As StreamingContext)
        InitFields()
        ReloadAssemblyFromName()
        InstantiateResourceManagers()
    End Sub

    ''' <summary>
    ''' Inits the static fields. These fields may be null after an deserialisation.
    ''' </summary>
    Private Shared Sub InitFields()
        If _assemblyCache Is Nothing Then
            _assemblyCache = New Dictionary(Of String, Assembly)()
        End If

        If _resourceManagerForCaches Is Nothing Then
            _resourceManagerForCaches = New Dictionary(Of Tuple(Of Assembly, String), ResourceManagerForCache)()
        End If
    End Sub

    ''' <summary>
    ''' Reloads the <see cref="_assembly"/> from <see cref="_assemblyName"/>.
    ''' </summary>
    Private Sub ReloadAssemblyFromName()
        ' The result is cached under the requested name, including when it is the fallback
        ' assembly.
        If Not _assemblyCache.ContainsKey(_assemblyName) Then
            Dim assembly As Assembly = GetAssembly(_assemblyName)
            _assemblyCache.Add(_assemblyName, assembly)
        End If
        Assembly = _assemblyCache(_assemblyName)
    End Sub

    ''' <summary>
    ''' Any load failure falls back to this library's own assembly. Resources are then looked up
    ''' there under the stored namespace.
    ''' </summary>
    Private Function GetAssembly(ByVal assemblyName As String) As Assembly
        Try
            Return Reflection.Assembly.[Load](assemblyName)
        Catch ex As Exception
            Return Me.GetType().Assembly
        End Try
    End Function

    Private Class ResourceManagerForCache
        Public Label As ResourceManager
        Public LabelLong As ResourceManager
        Public LabelShort As ResourceManager
        Public LabelMatrix As ResourceManager
        Public Description As ResourceManager
    End Class
End Class
End Namespace
