' Represents the error raised when no label exists for an identifier, and keeps that identifier on
' the exception. The identifier is written to serialization data under the key "identifier" in
' GetObjectData and read back by the protected serialization constructor.
Imports System.Runtime.Serialization
Imports System.Security.Permissions
Imports System.Globalization

Namespace Obdedex.MeasurementFramework
    ''' <summary>
    ''' LabelNotDefinedException is a Exception if a Label is not defined for the given identifier.
    ''' </summary>
    <Serializable()>
    Public Class LabelNotDefinedException
        Inherits Exception

        Private _identifier As String
#Region "Properties"
        Public ReadOnly Property Identifier() As String
            Get
                Return _identifier
            End Get
        End Property
#End Region

        <SecurityPermission(SecurityAction.Demand, SerializationFormatter:=True)>
        Public Overrides Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext)
            MyBase.GetObjectData(info, context)
            ' The key "identifier" must match the one read back in the protected serialization
            ' constructor.
            info.AddValue("identifier", _identifier)
        End Sub

        Public Sub New(ByVal identifier As String)
            MyBase.New(String.Format(CultureInfo.CurrentCulture, "Label for identifier {0} not found.", identifier))
            ' Validation can only run after the base constructor call, so the message is already
            ' built by then. An empty identifier also raises ArgumentNullException.
            If String.IsNullOrEmpty(identifier) Then
                Throw New ArgumentNullException(NameOf(identifier))
            End If
            _identifier = identifier
        End Sub

        Public Sub New()
            MyBase.New()
        End Sub

        Public Sub New(ByVal message As String, ByVal ex As Exception)
            MyBase.New(message, ex)
        End Sub

        Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
            MyBase.New(info, context)
            _identifier = info.GetString("identifier")
        End Sub
    End Class

End Namespace
