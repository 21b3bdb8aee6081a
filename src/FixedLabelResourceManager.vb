' Serves label texts for identifiers from five in-memory dictionaries, one for each kind: plain,
' short, long, matrix and description. Writers fill them through AddOrSetString, and every read
' goes through GetString. GetString tries the kind's own dictionary, then a backup dictionary, and
' as a last step logs a warning and returns the identifier in upper case. Short, long and matrix
' reads use the plain label dictionary as backup. Description passes its own dictionary twice, so
' it has no fallback text. LabelResource hands out an object bound to this manager, so its lookups
' come back to these properties.
Imports System.Collections.Generic
Imports Obdedex.MeasurementFramework
Imports Obdedex.LogWrapper

Namespace Obdedex.MeasurementFramework
    Public Class FixedLabelResourceManager
        Implements ILabelResourceManager

        Private Shared ReadOnly Log As New Logger("FixedLabelResource")

        ''' <summary>
        ''' A key exists only once a non-empty value has been written for it; later writes to that
        ''' key may store an empty string or Nothing.
        ''' </summary>
        Private ReadOnly _desc As New Dictionary(Of String, String)
        Private ReadOnly _label As New Dictionary(Of String, String)
        Private ReadOnly _labelShort As New Dictionary(Of String, String)
        Private ReadOnly _labelLong As New Dictionary(Of String, String)
        Private ReadOnly _labelMatrix As New Dictionary(Of String, String)

        Public ReadOnly Property Description(ByVal identifier As String) As String Implements ILabelResourceManager.Description
            Get
                Return GetString(_desc, _desc, identifier)
            End Get
        End Property

        Public ReadOnly Property Label(ByVal identifier As String) As String Implements ILabelResourceManager.Item
            Get
                Return GetString(_label, _label, identifier)
            End Get
        End Property

        Public ReadOnly Property LabelLong(identifier As String) As String Implements ILabelResourceManager.LabelLong
            Get
                Return GetString(_labelLong, _label, identifier)
            End Get
        End Property

        Public ReadOnly Property LabelResource(ByVal identifier As String) As LabelResource Implements ILabelResourceManager.LabelResource
            Get
                Return New LabelResource(identifier, Me)
            End Get
        End Property

        Public ReadOnly Property LabelShort(identifier As String) As String Implements ILabelResourceManager.LabelShort
            Get
                Return GetString(_labelShort, _label, identifier)
            End Get
        End Property

        Public ReadOnly Property LabelMatrix(ByVal identifier As String) As String Implements ILabelResourceManager.LabelMatrix
            Get
                Return GetString(_labelMatrix, _label, identifier)
            End Get
        End Property

        Public Sub AddOrSetLabel(ByVal identifier As String, ByVal newLabel As String)
            AddOrSetString(Me._label, identifier, newLabel)
        End Sub

        Public Sub AddOrSetLabel(ByVal identifier As String, ByVal newLabel As String, ByVal newLabelLong As String, ByVal newLabelShort As String, ByVal newDescription As String)
            AddOrSetString(Me._label, identifier, newLabel)
            AddOrSetString(Me._labelLong, identifier, newLabelLong)
            AddOrSetString(Me._labelShort, identifier, newLabelShort)
            ' For a new identifier this adds no matrix entry. For an existing one it blanks the
            ' entry, so LabelMatrix falls back to the plain label.
            AddOrSetString(Me._labelMatrix, identifier, String.Empty)
            AddOrSetString(Me._desc, identifier, newDescription)
        End Sub

        Private Shared Sub AddOrSetString(ByVal resources As Dictionary(Of String, String), ByVal identifier As String, ByVal value As String)
            ' Existing keys are overwritten even with empty values, but a new key needs a
            ' non-empty value. For example, a new identifier "rpm" set to "" stays absent.
            If resources.ContainsKey(identifier) Then
                resources(identifier) = value
            Else
                If Not String.IsNullOrEmpty(value) Then
                    resources.Add(identifier, value)
                End If
            End If
        End Sub


        Private Shared Function GetString(ByVal resource As IReadOnlyDictionary(Of String, String), ByVal backupResource As IReadOnlyDictionary(Of String, String), ByVal identifier As String) As String
            If resource.ContainsKey(identifier) AndAlso Not String.IsNullOrEmpty(resource(identifier)) Then
                Return resource(identifier)
            End If

            ' A backup entry is returned even when it is empty.
            If backupResource.ContainsKey(identifier) Then
                Return backupResource(identifier)
            Else
                Log.Warn(My.Resources.Strings.FixedLabelResourceManager_MissingResource + identifier)
                ' For identifier "rpm" with no entries in either dictionary, this returns "RPM".
                Return identifier.ToUpper()
            End If
        End Function


    End Class
End Namespace
