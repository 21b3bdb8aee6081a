' Splits a measurement collection into view groups in two stages. Each item is first keyed by its
' result's unit, with results that have no unit sharing StandardUnits.Empty, and it is only ever
' grouped with items of the same unit. Within a unit, optional item-type pairs steer placement: a
' same-group pair pulls the item into the first collection already holding its partner, and a
' different-group pair keeps it out of collections holding its partner. Otherwise the first
' collection is taken. Placement depends on item order, since partners are looked up only among
' items already placed.
Imports System.Collections.ObjectModel
Imports Obdedex.MeasurementFramework.Common
Imports Obdedex.MeasurementFramework.Formats
Imports Obdedex.MeasurementFramework.Measurement
Imports Obdedex.MeasurementFramework.Types
Imports Obdedex.MeasurementFramework.Values
Imports Obdedex.MeasurementFramework.Units

Namespace Obdedex.MeasurementFramework.Formats
    ''' <summary>
    ''' Creates a list with entries if the given collection.
    ''' Entries may be splitted if some rules are matched. See class constructors.
    ''' </summary>
    Public Class SplitInViewGroups
        Private ReadOnly _items As MeasurementItemCollection
        ''' <summary>
        ''' Each tuple is a symmetric rule between two item types, and either member can match.
        ''' </summary>
        Private ReadOnly _itemsForDifferentGroups As IEnumerable(Of Tuple(Of ItemType, ItemType))
        Private ReadOnly _itemsForSameGroups As IEnumerable(Of Tuple(Of ItemType, ItemType))

        Public Function GetGroups() As ReadOnlyCollection(Of MeasurementItemCollection)
            Dim dict As New Dictionary(Of AtomUnit, List(Of MeasurementItemCollection))

            ' For example, take types A, B and C of one unit and a single different-group pair (A,
            ' B): A opens collection 1; B's partner A is in collection 1, so B opens collection 2;
            ' C has no partners and joins collection 1, giving [A, C] and [B].
            For Each item In _items
                Dim unit As AtomUnit = GetUnit(item)
                If dict.ContainsKey(unit) = False Then
                    dict.Add(unit, New List(Of MeasurementItemCollection))
                End If

                Dim listOfSameItems = GetCorrespondingItemTypes(_itemsForSameGroups, item)
                Dim listOfDifferentItems = GetCorrespondingItemTypes(_itemsForDifferentGroups, item)

                ' Throws FormatException before this item is placed if one type is both a
                ' same-group and a different-group partner of it.
                CheckForIllegalOverlapping(listOfSameItems, listOfDifferentItems)

                Dim collectionToAdd = GetCollectionToAdd(dict, unit, listOfSameItems, listOfDifferentItems)
                collectionToAdd.AddOrSet(item)
            Next

            Dim returnList = GetReturnList(dict)
            ' Only the outer list is read-only; the collections inside are the ones built here.
            Return New ReadOnlyCollection(Of MeasurementItemCollection)(returnList)
        End Function

        Public Sub New(items As MeasurementItemCollection)
            If (items Is Nothing) Then Throw New ArgumentNullException("items")
            Me._items = items
            ' Without rules no item has partners, so all items of one unit end up in a single
            ' collection.
            _itemsForDifferentGroups = New List(Of Tuple(Of ItemType, ItemType))
            _itemsForSameGroups = New List(Of Tuple(Of ItemType, ItemType))
        End Sub

        Public Sub New(items As MeasurementItemCollection,
                itemsForDifferentGroups As IEnumerable(Of Tuple(Of ItemType, ItemType)),
                itemsForSameGroups As IEnumerable(Of Tuple(Of ItemType, ItemType)))
            If (items Is Nothing) Then Throw New ArgumentNullException("items")
            If (itemsForDifferentGroups Is Nothing) Then Throw New ArgumentNullException("itemsForDifferentGroups")
            If (itemsForSameGroups Is Nothing) Then Throw New ArgumentNullException("itemsForSameGroups")

            Me._items = items
            ' The rule sequences are kept as given and are enumerated again for each item.
            _itemsForDifferentGroups = itemsForDifferentGroups
            _itemsForSameGroups = itemsForSameGroups
        End Sub

        Private Shared Function GetReturnList(dict As Dictionary(Of AtomUnit, List(Of MeasurementItemCollection))) As List(Of MeasurementItemCollection)
            Dim returnList As New List(Of MeasurementItemCollection)
            For Each x In dict
                For Each y In x.Value
                    ' Within a unit, collections keep the order in which they were created.
                    If y.Count <> 0 Then
                        returnList.Add(y)
                    End If
                Next
            Next
            Return returnList
        End Function

        Private Shared Function GetUnit(item As MeasurementItem) As AtomUnit
            If item.Result Is Nothing Then
                Throw New ArgumentNullException("item", "The measurement item has a null result.")
            End If
            ' Only result types deriving from the open generic ValueWithPrecisionAndUnit(Of ) are
            ' read through IHaveAUnit; any other result type goes under StandardUnits.Empty.
            If item.Result.[GetType]().IsSubclassOfRawGeneric(GetType(ValueWithPrecisionAndUnit(Of ))) Then
                Return DirectCast(item.Result, IHaveAUnit).Unit
            End If
            Return StandardUnits.Empty
        End Function

        Private Shared Function GetCorrespondingItemTypes(itemsForGroups As IEnumerable(Of Tuple(Of ItemType, ItemType)), item As MeasurementItem) As List(Of ItemType)
            Dim returnList As New List(Of ItemType)

            For Each x In itemsForGroups
                ' Matches either side of the pair and returns the other side; a pair (A, A) yields
                ' A once, and repeated pairs yield repeated entries.
                If (x.Item1.Equals(item.IdentifierTriple.ItemType)) Then
                    returnList.Add(x.Item2)
                ElseIf (x.Item2.Equals(item.IdentifierTriple.ItemType)) Then
                    returnList.Add(x.Item1)
                End If
            Next

            Return returnList
        End Function

        Private Shared Sub CheckForIllegalOverlapping(itemTypesForSameGroup As List(Of ItemType), itemTypesForDifferentGroup As List(Of ItemType))
            For Each x In itemTypesForSameGroup
                If (itemTypesForDifferentGroup.Contains(x)) Then
                    Throw New FormatException("There are inconsistence entries in the same/different group setting.")
                End If
            Next
        End Sub

        Private Shared Function GetCollectionToAdd(dict As Dictionary(Of AtomUnit, List(Of MeasurementItemCollection)), unit As AtomUnit, itemTypesForSameGroup As List(Of ItemType),
                itemTypesForDifferentGroup As List(Of ItemType)) As MeasurementItemCollection
            Dim correspondingUnitList = dict(unit)
            Dim returnCollection As MeasurementItemCollection
            ' The first item of a unit always opens a new collection, without checking the rules.
            If correspondingUnitList.Count = 0 Then
                returnCollection = New MeasurementItemCollection()
                correspondingUnitList.Add(returnCollection)
                Return returnCollection
            End If

            'Get suitable collection: For same
            returnCollection = GetFirstCollectionThatContainsItemForSameGroup(correspondingUnitList, itemTypesForSameGroup)
            ' A same-group match wins before the different-group rule is checked for this item.
            If returnCollection IsNot Nothing Then
                Return returnCollection
            End If

            'Get suitable collection: For different
            returnCollection = GetFirstCollectionThatDontContainsItemForDifferenGroup(correspondingUnitList, itemTypesForDifferentGroup)
            If returnCollection IsNot Nothing Then
                Return returnCollection
            End If

            'Do default: Create a new list
            returnCollection = New MeasurementItemCollection()
            ' Reached only when every existing collection holds a different-group partner.
            correspondingUnitList.Add(returnCollection)
            Return returnCollection
        End Function

        Private Shared Function GetFirstCollectionThatContainsItemForSameGroup(lists As List(Of MeasurementItemCollection), itemTypesForSameGroup As List(Of ItemType)) As MeasurementItemCollection
            For Each x In lists
                For Each y In itemTypesForSameGroup
                    ' Collections are scanned in creation order, and the first one holding any
                    ' partner is taken even if a later one holds more.
                    If (x.Contains(y)) Then
                        Return x
                    End If
                Next
            Next
            Return Nothing
        End Function

        ''' <summary>
        ''' The first collection that holds none of the different-group partners. With no partners,
        ''' the first collection is always taken.
        ''' </summary>
        Private Shared Function GetFirstCollectionThatDontContainsItemForDifferenGroup(lists As List(Of MeasurementItemCollection), itemTypesForDifferentGroup As List(Of ItemType)) As MeasurementItemCollection
            For Each x In lists
                If Not itemTypesForDifferentGroup.Any(Function(y) x.Contains(y)) Then
                    Return x
                End If
            Next
            Return Nothing
        End Function
    End Class
End Namespace
