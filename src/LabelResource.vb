Imports System.Runtime.Serialization
Imports Obdedex.MeasurementFramework.Common


Namespace Obdedex.MeasurementFramework

''' <summary>
''' Serializes the identifier and the manager. The label texts are not stored and are looked up
''' again after loading.
''' </summary>
<DataContract([Namespace]:="http://ns.obdedex.de/MMF/")>
Public Class LabelResource
    Private _labelResourceManager As ILabelResourceManager

    Private _identifier As String
#Region "Properties"

    <DataMember()>
    Public Property Identifier() As String
        Get
            Return _identifier
        End Get
        Private Set(value As String)
            _identifier = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the Label for the actual culture.
    ''' </summary>
    <IgnoreDataMember()>
    Public ReadOnly Property Label() As String
        Get
            ' Each read asks the manager, so the text follows the manager's current culture.
            ' Nothing is cached here.
            Return _labelResourceManager.Item(_identifier)
        End Get
    End Property

    ''' <summary>
    ''' Returns the LabelShort for the actual culture.
    ''' </summary>
    <IgnoreDataMember()>
    Public ReadOnly Property LabelShort() As String
        Get
            Return _labelResourceManager.LabelShort(_identifier)
        End Get
    End Property

    ''' <summary>
    ''' Returns the LabelLong for the actual culture.
    ''' </summary>
    <IgnoreDataMember()>
    Public ReadOnly Property LabelLong() As String
        Get
            Return _labelResourceManager.LabelLong(_identifier)
        End Get
    End Property

    ''' <summary>
    ''' Returns the LabelMatrix for the actual culture.
    ''' </summary>
    <IgnoreDataMember()>
    Public ReadOnly Property LabelMatrix() As String
        Get
            Return _labelResourceManager.LabelMatrix(_identifier)
        End Get
    End Property

    ''' <summary>
    ''' Returns the Description for The actual culture.
    ''' </summary>
    <IgnoreDataMember()>
    Public ReadOnly Property Description() As String
        Get
            Return _labelResourceManager.Description(_identifier)
        End Get
    End Property

    ''' <summary>
    ''' Exposes the concrete LabelResourceManager type for the data contract. DirectCast throws if
    ''' the manager is another ILabelResourceManager implementation.
    ''' </summary>
    <DataMember()>
    Private Property LabelResourceManager() As LabelResourceManager
        Get
            Return DirectCast(_labelResourceManager, LabelResourceManager)
        End Get
        Set(value As LabelResourceManager)
            _labelResourceManager = value
        End Set
    End Property

#End Region
    ''' <summary>
    ''' LabelResource contains the labels for an defined identifier.
    ''' </summary>
    ''' <param name="identifier">You have to pass an identifier to check for the labels.</param>
    ''' <remarks>The identifier should always be upper case.</remarks>
    Public Sub New(ByVal identifier As String, ByVal labelResourceManager As ILabelResourceManager)
        ' An empty identifier is rejected with ArgumentNullException, the same as Nothing.
        If String.IsNullOrEmpty(identifier) Then Throw New ArgumentNullException(NameOf(identifier))
        If labelResourceManager Is Nothing Then Throw New ArgumentNullException(NameOf(labelResourceManager))

        _identifier = identifier
        _labelResourceManager = labelResourceManager
    End Sub

    ''' <summary>
    ''' Two instances are equal when they have exactly the same type and the same identifier. The
    ''' manager is not compared.
    ''' </summary>
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        Dim retVal As Boolean

        If obj Is Nothing Then
            retVal = False
        Else
            If obj.GetType() IsNot Me.GetType() Then
                retVal = False
            ElseIf (_identifier = DirectCast(obj, LabelResource)._identifier) Then
                retVal = True
            Else
                retVal = False
            End If
        End If
        Return retVal
    End Function

    Public Overrides Function GetHashCode() As Integer
        ' Hashes the identifier only, matching Equals.
        Return _identifier.GetHashCode()
    End Function

End Class
End Namespace
