Imports System.Collections
Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports Obdedex.MeasurementFramework.Common

Namespace Obdedex.MeasurementFramework.Types
    ''' <summary>
    ''' Read-only map from sensor type to its item types. Both the map and each item list are
    ''' exposed read-only.
    ''' </summary>
    Public NotInheritable Class ReadOnlyItemTypesDictionary
        Inherits Global.Obdedex.MeasurementFramework.Common.ReadOnlyDictionary(Of SensorType, ReadOnlyCollection(Of ItemType))

        Friend Sub New(ByVal dictionary As IDictionary(Of SensorType, ReadOnlyCollection(Of ItemType)))
            MyBase.New(dictionary)
        End Sub

        ''' <summary>
        ''' Goes through the non-generic overload, so each value must be an IEnumerable(Of ItemType).
        ''' </summary>
        Public Shared Function Create(dictionary As ItemTypesDictionary) As ReadOnlyItemTypesDictionary
            Return Create(DirectCast(dictionary, IDictionary))
        End Function

        Public Shared Function Create(dictionary As IDictionary) As ReadOnlyItemTypesDictionary
            If dictionary Is Nothing Then Throw New ArgumentNullException("dictionary")

            ' Entries are copied into a new dictionary, so later key changes in the source are not
            ' seen. The item lists are wrapped, not copied.
            Dim temporaryDict As New Dictionary(Of SensorType, ReadOnlyCollection(Of ItemType))
            Dim e As IDictionaryEnumerator = dictionary.GetEnumerator()
            While e.MoveNext()
                Dim entry As DictionaryEntry = DirectCast(e.Current, DictionaryEntry)
                ' Throws InvalidCastException when a key is not a SensorType or a value is not an
                ' IEnumerable(Of ItemType).
                ToReadonlyAndAdd(DirectCast(entry.Key, SensorType), DirectCast(entry.Value, IEnumerable(Of ItemType)), temporaryDict)
            End While

            Return New ReadOnlyItemTypesDictionary(temporaryDict)
        End Function

        Public Shared Function Create(dictionary As Dictionary(Of SensorType, ICollection(Of ItemType))) As ReadOnlyItemTypesDictionary
            Return Create(DirectCast(dictionary, IDictionary(Of SensorType, ICollection(Of ItemType))))
        End Function

        Public Shared Function Create(dictionary As IDictionary(Of SensorType, ICollection(Of ItemType))) As ReadOnlyItemTypesDictionary
            If dictionary Is Nothing Then Throw New ArgumentNullException("dictionary")

            Dim temporaryDict As New Dictionary(Of SensorType, ReadOnlyCollection(Of ItemType))
            For Each entry In dictionary
                ToReadonlyAndAdd(entry.Key, entry.Value, temporaryDict)
            Next

            Return New ReadOnlyItemTypesDictionary(temporaryDict)
        End Function

        Private Shared Sub ToReadonlyAndAdd(ByVal key As SensorType, value As IEnumerable(Of ItemType), ByVal dict As Dictionary(Of SensorType, ReadOnlyCollection(Of ItemType)))
            ' ReadOnlyCollection wraps a given list, so later edits to that list show through; other
            ' collections are copied into a list. A null value throws ArgumentNullException.
            Dim itemsAsReadonly As ReadOnlyCollection(Of ItemType) = New ReadOnlyCollection(Of ItemType)(If(TryCast(value, IList(Of ItemType)), value.ToList()))
            dict.Add(key, itemsAsReadonly)
        End Sub

    End Class

End Namespace
