' Stores format overrides in three two-level maps, keyed by identifier triple, by abstract type or
' by atom unit, and then by the format's concrete Type. The default indexer resolves an item's
' format by walking a fixed precedence chain: exact triple, item type, sensor type, device type,
' item-type category, and finally unit for ValueOfDouble results. If nothing matches, it falls
' back to the result's StandardFormat. Contains and GetFormatFromDictionary walk the same chain,
' and the indexer calls Contains first because the lookup throws on a miss. Each AddOrSet, Remove
' and Reset raises PropertyChanged for Format.
Imports System.ComponentModel
Imports Obdedex.MeasurementFramework.Measurement
Imports Obdedex.MeasurementFramework.Types
Imports Obdedex.MeasurementFramework.Units
Imports Obdedex.MeasurementFramework.Values

Namespace Obdedex.MeasurementFramework.Formats

Public Class FormatDictionary
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Most specific overrides, for one exact identifier triple, looked up first. Each inner map is
    ''' keyed by a format's runtime type, so one key can hold one format per format type.
    ''' </summary>
    Private ReadOnly _formatsByIdentifier As New Dictionary(Of MeasurementItemIdentifierTriple, Dictionary(Of Type, Format))
    ''' <summary>
    ''' Formats keyed by unit; consulted last, and only when the result is a ValueOfDouble.
    ''' </summary>
    Private ReadOnly _formatsByUnit As New Dictionary(Of AtomUnit, Dictionary(Of Type, Format))
    ''' <summary>
    ''' One map serves item types, sensor types, device types and item-type categories alike, so a
    ''' format set for a type applies in whichever of those positions that type appears.
    ''' </summary>
    Private ReadOnly _formatsByAbstractType As New Dictionary(Of AbstractType, Dictionary(Of Type, Format))

    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Returns the winning override, or the result's own StandardFormat when no map holds a format
    ''' of exactly item.Result.FormatType.
    ''' </summary>
    Default Public Overridable ReadOnly Property Format(item As MeasurementItem) As Format
        Get
            If item Is Nothing Then Throw New ArgumentNullException(NameOf(item))

            If Contains(item) Then
                Return GetFormatFromDictionary(item)
            Else
                Return item.Result.StandardFormat
            End If
        End Get
    End Property


    ''' <summary>
    ''' Must test the same keys in the same order as GetFormatFromDictionary, or the indexer could
    ''' throw. Each key is dereferenced, and Dictionary.ContainsKey rejects a null key, so the item,
    ''' its result, its triple and the triple's types must be non-null.
    ''' </summary>
    Public Function Contains(item As MeasurementItem) As Boolean
        If DictContainsKey(_formatsByIdentifier, item.IdentifierTriple, item.Result.FormatType) Then
            Return True
        ElseIf DictContainsKey(_formatsByAbstractType, item.IdentifierTriple.ItemType, item.Result.FormatType) Then
            Return True
        ElseIf DictContainsKey(_formatsByAbstractType, item.IdentifierTriple.SensorType, item.Result.FormatType) Then
            Return True
        ElseIf DictContainsKey(_formatsByAbstractType, item.IdentifierTriple.DeviceType, item.Result.FormatType) Then
            Return True
        ElseIf DictContainsKey(_formatsByAbstractType, item.IdentifierTriple.ItemType.Category, item.Result.FormatType) Then
            Return True
        Else
            ' Results that are not ValueOfDouble stop here with False.
            Dim result = TryCast(item.Result, ValueOfDouble)
            If result IsNot Nothing AndAlso DictContainsKey(_formatsByUnit, result.Unit, item.Result.FormatType) Then Return True

            Return False
        End If
    End Function

    ''' <summary>
    ''' True only when the outer key exists and its inner map has an entry for exactly this Type; a
    ''' format registered under a base or derived type does not match.
    ''' </summary>
    Private Shared Function DictContainsKey(Of Tkey)(dictionary As Dictionary(Of Tkey, Dictionary(Of Type, Format)), key As Tkey, formatType As Type) As Boolean
        If dictionary.ContainsKey(key) AndAlso dictionary(key).ContainsKey(formatType) Then Return True

        Return False
    End Function

    ''' <summary>
    ''' Returns the first hit in the precedence chain. Example: if the triple has no entry but both
    ''' its sensor type and its device type hold a format of the result's FormatType, the sensor
    ''' type's format is returned.
    ''' </summary>
    Protected Function GetFormatFromDictionary(item As MeasurementItem) As Format
        If DictContainsKey(_formatsByIdentifier, item.IdentifierTriple, item.Result.FormatType) Then
            Return GetFormatFromDictionary(_formatsByIdentifier, item.IdentifierTriple, item.Result.FormatType)
        ElseIf DictContainsKey(_formatsByAbstractType, item.IdentifierTriple.ItemType, item.Result.FormatType) Then
            Return GetFormatFromDictionary(_formatsByAbstractType, item.IdentifierTriple.ItemType, item.Result.FormatType)
        ElseIf DictContainsKey(_formatsByAbstractType, item.IdentifierTriple.SensorType, item.Result.FormatType) Then
            Return GetFormatFromDictionary(_formatsByAbstractType, item.IdentifierTriple.SensorType, item.Result.FormatType)
        ElseIf DictContainsKey(_formatsByAbstractType, item.IdentifierTriple.DeviceType, item.Result.FormatType) Then
            Return GetFormatFromDictionary(_formatsByAbstractType, item.IdentifierTriple.DeviceType, item.Result.FormatType)
        ElseIf DictContainsKey(_formatsByAbstractType, item.IdentifierTriple.ItemType.Category, item.Result.FormatType) Then
            Return GetFormatFromDictionary(_formatsByAbstractType, item.IdentifierTriple.ItemType.Category, item.Result.FormatType)
        Else
            Dim result = TryCast(item.Result, ValueOfDouble)
            If result IsNot Nothing AndAlso DictContainsKey(_formatsByUnit, result.Unit, item.Result.FormatType) Then Return GetFormatFromDictionary(_formatsByUnit, result.Unit, item.Result.FormatType)

            ' Reached only when no map matches, which the indexer avoids by checking Contains
            ' first.
            Throw New KeyNotFoundException()
        End If
    End Function

    ''' <summary>
    ''' After this single notification, the indexer returns each result's StandardFormat.
    ''' </summary>
    Public Sub Reset()
        _formatsByIdentifier.Clear()
        _formatsByUnit.Clear()
        _formatsByAbstractType.Clear()
        RaiseFormatPropertyChanged()
    End Sub

    Private Sub RaiseFormatPropertyChanged()
        ' The name is that of the default indexer, so every change is reported for Format as a
        ' whole, never for one key.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Format)))
    End Sub

    Private Shared Function GetFormatFromDictionary(Of Tkey)(dictionary As Dictionary(Of Tkey, Dictionary(Of Type, Format)), key As Tkey, formatType As Type) As Format
        Return dictionary(key)(formatType)
    End Function

    ''' <summary>
    ''' Replaces a format of the same runtime type under this key, or adds it; formats of other
    ''' types under the key are kept. The check is needed because AddFormatToDictionary uses
    ''' Dictionary.Add, which throws on a duplicate.
    ''' </summary>
    Public Sub AddOrSet(key As AbstractType, format As Format)
        If key Is Nothing Then Throw New ArgumentNullException(NameOf(key))
        If format Is Nothing Then Throw New ArgumentNullException(NameOf(format))

        If DictContainsKey(Of AbstractType)(_formatsByAbstractType, key, format.GetType()) Then
            SetFormatToDictionary(_formatsByAbstractType, key, format)
        Else
            AddFormatToDictionary(_formatsByAbstractType, key, format)
        End If

        RaiseFormatPropertyChanged()
    End Sub

    Public Sub AddOrSet(key As MeasurementItemIdentifierTriple, format As Format)
        If key Is Nothing Then Throw New ArgumentNullException(NameOf(key))
        If format Is Nothing Then Throw New ArgumentNullException(NameOf(format))

        If DictContainsKey(Of MeasurementItemIdentifierTriple)(_formatsByIdentifier, key, format.GetType()) Then
            SetFormatToDictionary(_formatsByIdentifier, key, format)
        Else
            AddFormatToDictionary(_formatsByIdentifier, key, format)
        End If

        RaiseFormatPropertyChanged()
    End Sub


    ''' <summary>
    ''' Requires the outer key to exist already, since the outer indexer throws otherwise; the
    ''' AddOrSet overloads check this first.
    ''' </summary>
    Protected Overridable Sub SetFormatToDictionary(Of Tkey)(dictionary As Dictionary(Of Tkey, Dictionary(Of Type, Format)), key As Tkey, format As Format)

        If dictionary Is Nothing Then Throw New ArgumentNullException(NameOf(dictionary))
        If key Is Nothing Then Throw New ArgumentNullException(NameOf(key))
        If format Is Nothing Then Throw New ArgumentNullException(NameOf(format))

        dictionary(key)(format.GetType()) = format
    End Sub

    Public Function Contains(key As AbstractType, formatType As Type) As Boolean
        Return DictContainsKey(_formatsByAbstractType, key, formatType)
    End Function

    Public Function Contains(key As MeasurementItemIdentifierTriple, formatType As Type) As Boolean
        Return DictContainsKey(_formatsByIdentifier, key, formatType)
    End Function

    ''' <summary>
    ''' Throws KeyNotFoundException if the triple has no entry; an absent format type is ignored.
    ''' The notification is raised either way, and an emptied inner map is left in place, which
    ''' DictContainsKey treats as no match.
    ''' </summary>
    Public Sub Remove(key As MeasurementItemIdentifierTriple, formatType As Type)
        DictRemoveKey(_formatsByIdentifier, key, formatType)
        RaiseFormatPropertyChanged()
    End Sub

    Public Sub AddOrSet(key As AtomUnit, format As Format)
        If key Is Nothing Then Throw New ArgumentNullException(NameOf(key))
        If format Is Nothing Then Throw New ArgumentNullException(NameOf(format))

        If DictContainsKey(Of AtomUnit)(_formatsByUnit, key, format.GetType()) Then
            SetFormatToDictionary(_formatsByUnit, key, format)
        Else
            AddFormatToDictionary(_formatsByUnit, key, format)
        End If

        RaiseFormatPropertyChanged()
    End Sub

    Public Function Contains(key As AtomUnit, formatType As Type) As Boolean
        Return DictContainsKey(_formatsByUnit, key, formatType)
    End Function

    Public Sub Remove(key As AtomUnit, formatType As Type)
        DictRemoveKey(_formatsByUnit, key, formatType)
        RaiseFormatPropertyChanged()
    End Sub

    ''' <summary>
    ''' Creates the inner map on first use of a key; adding a second format of the same runtime type
    ''' under that key throws.
    ''' </summary>
    Protected Overridable Sub AddFormatToDictionary(Of Tkey)(dictionary As Dictionary(Of Tkey, Dictionary(Of Type, Format)), key As Tkey, format As Format)

        If dictionary Is Nothing Then Throw New ArgumentNullException(NameOf(dictionary))
        If key Is Nothing Then Throw New ArgumentNullException(NameOf(key))
        If format Is Nothing Then Throw New ArgumentNullException(NameOf(format))

        If Not dictionary.ContainsKey(key) Then dictionary.Add(key, New Dictionary(Of Type, Format))
        dictionary(key).Add(format.GetType(), format)
    End Sub

    Private Shared Sub DictRemoveKey(Of Tkey)(dictionary As Dictionary(Of Tkey, Dictionary(Of Type, Format)), key As Tkey, formatType As Type)
        dictionary(key).Remove(formatType)
    End Sub
End Class
End Namespace
