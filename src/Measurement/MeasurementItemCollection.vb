' Keeps an observable list of measurement items together with lookup tables that index the same
' items by identifier triple, by list position, and by each type component of the triple (sensor,
' item and device type). The base collection's insert, set, move, remove and clear hooks, plus the
' range hooks, are overridden so the list and the tables change together under one lock on the
' collection's SyncRoot. Insert rejects a second item whose triple is already present, while
' AddOrSet replaces that item in place. Each item in the tables has its change events forwarded
' through one collection-level event; the handlers are attached when the item enters the tables
' and detached when it leaves. Equality treats two collections as multisets of items, so order
' does not matter.
Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports System.Globalization
Imports System.Runtime.Serialization
Imports Obdedex.MeasurementFramework.Types

Namespace Obdedex.MeasurementFramework.Measurement

    ''' <summary>
    ''' Only the enumerated items are serialized; the lookup tables are rebuilt from the list in
    ''' AfterDeserialization.
    ''' </summary>
    <CollectionDataContract(Name:="MeasurementItemCollection", Namespace:="http://ns.example/MMF/")>
    Public Class MeasurementItemCollection
        Inherits MeasurementItemAddRangeCollection
        Implements IEqualityComparer(Of MeasurementItemCollection)

        ''' <summary>
        ''' Raised with the item itself as sender, never the collection, so listeners can tell which
        ''' item changed.
        ''' </summary>
        Public Event AnyPropertyInAnyMeasurementItemResultChanged As EventHandler

#Region "Types"

#Disable Warning IDE1006 ' Naming Styles
#Region "Helper Members"
        ''' <summary>
        ''' Reverse lookups from a type component to the items carrying it; a key is removed once
        ''' its list empties, so the keys are exactly the types in use.
        ''' </summary>
        ReadOnly _sensorTypeDictionary As Dictionary(Of SensorType, List(Of MeasurementItem))
        ReadOnly _itemTypeDictionary As Dictionary(Of ItemType, List(Of MeasurementItem))
        ReadOnly _deviceTypeDictionary As Dictionary(Of DeviceType, List(Of MeasurementItem))
        ''' <summary>
        ''' Triple to stored item; AddToDict keeps the first value for a key, so a later item with
        ''' the same triple does not overwrite it.
        ''' </summary>
        ReadOnly _identifierDictionary As Dictionary(Of MeasurementItemIdentifierTriple, MeasurementItem)
        ''' <summary>
        ''' Triple to list position; any step that shifts positions must call RebuildIndexDictionary
        ''' or IndexOf and AddOrSet read stale slots.
        ''' </summary>
        ReadOnly _indexDictionary As Dictionary(Of MeasurementItemIdentifierTriple, Integer)
        ''' <summary>
        ''' SyncLock is reentrant for the owning thread, so helpers that lock again while a caller
        ''' already holds this lock do not deadlock.
        ''' </summary>
        ReadOnly _lockObject As Object
#End Region
#Enable Warning IDE1006 ' Naming Styles

        Public ReadOnly Property SensorTypes As ReadOnlyCollection(Of SensorType)
            Get
                ' Keys are copied by ToList, so the result is a snapshot and does not follow later
                ' changes.
                Return New ReadOnlyCollection(Of SensorType)(_sensorTypeDictionary.Keys.ToList())
            End Get
        End Property

        Public ReadOnly Property ItemTypes As ReadOnlyCollection(Of ItemType)
            Get
                Return New ReadOnlyCollection(Of ItemType)(_itemTypeDictionary.Keys.ToList())
            End Get
        End Property

        Public ReadOnly Property DeviceTypes As ReadOnlyCollection(Of DeviceType)
            Get
                Return New ReadOnlyCollection(Of DeviceType)(_deviceTypeDictionary.Keys.ToList())
            End Get
        End Property

        ''' <summary>
        ''' Combines an exact-type table lookup with a scan for items whose item type's category
        ''' equals the argument. For example, passing an ItemType that is also the category of other
        ''' item types returns the items of that type and also the items of every type in that
        ''' category.
        ''' </summary>
        Default Public Overloads ReadOnly Property Item(abstractType As AbstractType) As ReadOnlyCollection(Of MeasurementItem)
            Get
                ' From collection all items
                ' Combine both results

                Dim matchingItems As New List(Of MeasurementItem)

                ' GetType() Is matches the exact runtime type, so an instance of a derived class
                ' hits none of the three tables and only the category scan applies; a Nothing
                ' argument fails here with NullReferenceException.
                If abstractType.GetType() Is GetType(SensorType) AndAlso _sensorTypeDictionary.ContainsKey(CType(abstractType, SensorType)) Then
                    matchingItems.AddRange(_sensorTypeDictionary(CType(abstractType, SensorType)))
                End If

                If abstractType.GetType() Is GetType(ItemType) AndAlso _itemTypeDictionary.ContainsKey(CType(abstractType, ItemType)) Then
                    matchingItems.AddRange(_itemTypeDictionary(CType(abstractType, ItemType)))
                End If

                If abstractType.GetType() Is GetType(DeviceType) AndAlso _deviceTypeDictionary.ContainsKey(CType(abstractType, DeviceType)) Then
                    matchingItems.AddRange(_deviceTypeDictionary(CType(abstractType, DeviceType)))
                End If

                ' Deferred query over the inner list; it runs only when AddRange enumerates it.
                Dim categoryItems = From i In MyBase.Items
                                    Where i.IdentifierTriple.ItemType.Category IsNot Nothing AndAlso i.IdentifierTriple.ItemType.Category.Equals(abstractType)

                If categoryItems IsNot Nothing Then
                    matchingItems.AddRange(categoryItems)
                End If

                Return New ReadOnlyCollection(Of MeasurementItem)(matchingItems)
            End Get
        End Property

        Default Public Overloads ReadOnly Property Item(sensorType As SensorType) As ReadOnlyCollection(Of MeasurementItem)
            Get
                ' An unknown key gives an empty result instead of an exception; a known key wraps
                ' the stored list itself, so later additions of that type show through.
                If Not _sensorTypeDictionary.ContainsKey(sensorType) Then
                    Return New ReadOnlyCollection(Of MeasurementItem)(New Collection(Of MeasurementItem))
                End If
                Return New ReadOnlyCollection(Of MeasurementItem)(_sensorTypeDictionary(sensorType))
            End Get
        End Property

        Default Public Overloads ReadOnly Property Item(itemType As ItemType) As ReadOnlyCollection(Of MeasurementItem)
            Get
                If Not _itemTypeDictionary.ContainsKey(itemType) Then
                    Return New ReadOnlyCollection(Of MeasurementItem)(New Collection(Of MeasurementItem))
                End If
                Return New ReadOnlyCollection(Of MeasurementItem)(_itemTypeDictionary(itemType))
            End Get
        End Property

        Default Public Overloads ReadOnly Property Item(deviceType As DeviceType) As ReadOnlyCollection(Of MeasurementItem)
            Get
                If Not _deviceTypeDictionary.ContainsKey(deviceType) Then
                    Return New ReadOnlyCollection(Of MeasurementItem)(New Collection(Of MeasurementItem))
                End If
                Return New ReadOnlyCollection(Of MeasurementItem)(_deviceTypeDictionary(deviceType))
            End Get
        End Property

        Default Public Overloads ReadOnly Property Item(itemType As ItemType, sensorType As SensorType) As ReadOnlyCollection(Of MeasurementItem)
            Get
                ' The sensor type is compared by reference (Is), not by Equals, so an equal but
                ' distinct SensorType instance matches nothing.
                Dim matches = From x In Item(itemType)
                              Where x.IdentifierTriple.SensorType Is sensorType

                If Not matches.Any() Then
                    Return New ReadOnlyCollection(Of MeasurementItem)(New Collection(Of MeasurementItem))
                End If
                Return New ReadOnlyCollection(Of MeasurementItem)(matches.ToList)
            End Get
        End Property
#End Region

#Region "Ctor"

        ReadOnly _items As ReadOnlyObservableCollection(Of MeasurementItem)
        ''' <summary>
        ''' Shadows the base's protected Items; inside this class MyBase.Items is the writable inner
        ''' list, while this property is a read-only observable view of it.
        ''' </summary>
        Public ReadOnly Property Items As ReadOnlyObservableCollection(Of MeasurementItem)
            Get
                Return _items
            End Get
        End Property

        Default Public Overloads ReadOnly Property Item(itemIdentifier As MeasurementItemIdentifierTriple) As MeasurementItem
            Get
                ' Throws KeyNotFoundException when the triple is not present; use Contains first.
                Return _identifierDictionary(itemIdentifier)
            End Get
        End Property

        Default Public Overloads ReadOnly Property Item(index As Integer) As MeasurementItem
            Get
                Return MyBase.Item(index)
            End Get
        End Property

        ''' <summary>
        ''' Membership is decided by identifier triple, so a different instance with the same triple
        ''' counts as contained.
        ''' </summary>
        Public ReadOnly Property Contains(measurementItem As MeasurementItem) As Boolean
            Get
                If measurementItem Is Nothing Then
                    Throw New ArgumentNullException(NameOf(measurementItem))
                End If
                Return Contains(measurementItem.IdentifierTriple)
            End Get
        End Property

        Public ReadOnly Property Contains(itemIdentifier As MeasurementItemIdentifierTriple) As Boolean
            Get
                If itemIdentifier Is Nothing Then
                    Throw New ArgumentNullException(NameOf(itemIdentifier))
                End If
                Return _identifierDictionary.ContainsKey(itemIdentifier)
            End Get
        End Property

        Public ReadOnly Property Contains(key As DeviceType) As Boolean
            Get
                If key Is Nothing Then
                    Throw New ArgumentNullException(NameOf(key))
                End If

                Return _deviceTypeDictionary.ContainsKey(key)
            End Get
        End Property

        Public ReadOnly Property Contains(key As ItemType) As Boolean
            Get
                If key Is Nothing Then
                    Throw New ArgumentNullException(NameOf(key))
                End If

                Return _itemTypeDictionary.ContainsKey(key)
            End Get
        End Property

        Public ReadOnly Property Contains(key As SensorType) As Boolean
            Get
                If key Is Nothing Then
                    Throw New ArgumentNullException(NameOf(key))
                End If

                Return _sensorTypeDictionary.ContainsKey(key)
            End Get
        End Property


        ''' <summary>
        ''' True when at least one item has <paramref name="itemType"/> as its item type or as its
        ''' item type's category (the AbstractType lookup of the default indexer).
        ''' </summary>
        Public Function OnlyContainsItemOfCategory(itemType As ItemType) As Boolean
            Return Me(CType(itemType, AbstractType)).Count > 0
        End Function

        ''' <summary>
        ''' Reads the recorded position instead of scanning, so it is only as current as
        ''' _indexDictionary; Nothing or an unknown triple gives -1.
        ''' </summary>
        Public ReadOnly Property IndexOf(measurementItem As MeasurementItem) As Integer
            Get
                If measurementItem Is Nothing OrElse Not _indexDictionary.ContainsKey(measurementItem.IdentifierTriple) Then
                    Return -1
                End If
                Return _indexDictionary.Item(measurementItem.IdentifierTriple)
            End Get
        End Property

        Public Sub New()
            _sensorTypeDictionary = New Dictionary(Of SensorType, List(Of MeasurementItem))()
            _itemTypeDictionary = New Dictionary(Of ItemType, List(Of MeasurementItem))()
            _deviceTypeDictionary = New Dictionary(Of DeviceType, List(Of MeasurementItem))()
            _identifierDictionary = New Dictionary(Of MeasurementItemIdentifierTriple, MeasurementItem)()
            _indexDictionary = New Dictionary(Of MeasurementItemIdentifierTriple, Integer)()
            _lockObject = CType(Me, ICollection).SyncRoot
            ' The view constructor needs an ObservableCollection(Of MeasurementItem), so the base
            ' type is one; the view relays this collection's change notifications.
            _items = New ReadOnlyObservableCollection(Of MeasurementItem)(Me)
        End Sub
#End Region

#Region "Methods"

        Friend Sub Add(measurementItem As MeasurementItem)
            ' Collection.Add goes through the InsertItem override, so the duplicate check and
            ' table updates apply.
            MyBase.Add(measurementItem)
        End Sub

        ''' <summary>
        ''' Replace-or-append by triple: an existing triple is overwritten at its recorded position,
        ''' otherwise the item is appended. The whole decision runs under the lock, so no other
        ''' writer can add the same triple between the check and the write.
        ''' </summary>
        Friend Sub AddOrSet(measurementItem As MeasurementItem)
            SyncLock _lockObject

                If Contains(measurementItem) Then
                    ' SetItem with a non-Nothing item goes to SetItemMethod, which swaps the table
                    ' entries and keeps the position.
                    SetItem(_indexDictionary(measurementItem.IdentifierTriple), measurementItem)
                    Return
                End If

                MyBase.Add(measurementItem)
            End SyncLock
        End Sub

        Public Shadows Sub Remove(measurementItem As MeasurementItem)
            If measurementItem Is Nothing Then
                Throw New ArgumentNullException(NameOf(measurementItem))
            End If

            ' Looks up the stored instance by triple, so passing an equal-triple copy removes the
            ' held item; an unknown triple throws KeyNotFoundException here.
            Dim original = Item(measurementItem.IdentifierTriple)

            ' Base Remove ends in the RemoveItem override, which updates the tables and positions.
            If Not MyBase.Remove(original) Then
                Throw New Exception("Deletion of item in 'MeasurementItemCollection' was not successful.")
            End If
        End Sub

        Public Overrides Function ContainsItem(measurementItem As MeasurementItem) As Boolean
            Return Contains(measurementItem)
        End Function

        ''' <summary>
        ''' Clears the inner list directly, so no CollectionChanged is raised; the tables are reset
        ''' first because detaching handlers needs the items still in the list.
        ''' </summary>
        Public Overrides Sub ClearWithoutNotify()
            SyncLock _lockObject
                ResetHelper()
                MyBase.Items.Clear()
            End SyncLock
        End Sub

        ''' <summary>
        ''' Appends to the inner list without notification and without the duplicate check; the new
        ''' item's index is Count - 1 after the append, e.g. 3 when Count becomes 4.
        ''' </summary>
        Protected Overrides Sub AddRangeItem(newItem As MeasurementItem)
            MyBase.Items.Add(newItem)
            Dim index = Count - 1
            AddToHelper(newItem, index)
        End Sub

        ''' <summary>
        ''' Like SetItemMethod, the old item leaves the tables and loses its handlers before the
        ''' new one goes in, but without a notification.
        ''' </summary>
        Protected Overrides Sub SetRangeItem(index As Integer, newItem As MeasurementItem)
            SyncLock _lockObject
                HandleOriginalItem(index)
                AddToHelper(newItem, index)
                MyBase.Items(index) = newItem
            End SyncLock
        End Sub

        Public Overrides Function IndexOfItem(itemToReplace As MeasurementItem) As Integer
            Return IndexOf(itemToReplace)
        End Function

#End Region

#Region "Insert Item"

        Protected Overrides Sub InsertItem(index As Integer, measurementItem As MeasurementItem)

            ' Every Add and Insert path passes here, so a second item with an existing triple is
            ' rejected before any table changes.
            If Contains(measurementItem) Then
                Throw New DuplicateItemException(String.Format(CultureInfo.InvariantCulture, "An item with this item identifier triple already exists in the collection."))
            End If

            InsertItemMethod(index, measurementItem)
        End Sub

        <OnDeserialized>
        Private Sub AfterDeserialization(context As StreamingContext)
            ' Fills the tables from whatever items deserialization left in the list.
            RebuildHelperDictionaries()
        End Sub

        Private Sub InsertItemMethod(index As Integer, measurementItem As MeasurementItem)
            SyncLock _lockObject
                ' The tables are updated before the base insert raises CollectionChanged, so
                ' handlers of that event can already look the new item up.
                AddToHelper(measurementItem, index)
                MyBase.InsertItem(index, measurementItem)

                ' Only an insert before the end shifts later items. With Count 3 after the insert,
                ' index 2 is an append and needs no rebuild, while index 0 moves the two older
                ' items from 0,1 to 1,2.
                If index < Count - 1 Then
                    RebuildIndexDictionary()
                End If
            End SyncLock
        End Sub
#End Region

#Region "Move Item"

        Protected Overrides Sub MoveItem(oldIndex As Integer, newIndex As Integer)
            SyncLock _lockObject
                ' A move shifts every item between the two positions, e.g. moving 0 to 2 in
                ' [A,B,C] gives [B,C,A] and all three positions change, so the whole index table
                ' is rebuilt.
                MyBase.MoveItem(oldIndex, newIndex)
                RebuildIndexDictionary()
            End SyncLock
        End Sub
#End Region

#Region "Remove Item"

        Protected Overrides Sub RemoveItem(index As Integer)
            SyncLock _lockObject
                ' The old item is read before the base removal, while it is still at this index;
                ' later items shift down by one, hence the rebuild.
                RemoveFromHelper(MyBase.Item(index))
                MyBase.RemoveItem(index)
                RebuildIndexDictionary()
            End SyncLock
        End Sub
#End Region

#Region "Set Item"

        Protected Overrides Sub SetItem(index As Integer, newItem As MeasurementItem)

            ' Setting Nothing is treated as removing the slot, so Nothing never sits in the list.
            If newItem IsNot Nothing Then
                SetItemMethod(index, newItem)
            Else
                RemoveAt(index)
            End If
        End Sub

        Private Sub SetItemMethod(index As Integer, newItem As MeasurementItem)
            SyncLock _lockObject
                '   When an Item is replaced all dictionary entries have to be removed and readded under the same key
                '   The index dictionary remains, since BaseCollection holding order is the same, only replaced not moved
                HandleOriginalItem(index)

                AddToHelper(newItem, index)

                MyBase.SetItem(index, newItem)
            End SyncLock
        End Sub
#End Region

#Region "Clear Items"

        Public Sub ClearAllExceptId()
            ' The captured items survive the clear because ClearItems empties the tables, not the
            ' item lists they held; AddRange then puts them back.
            Dim idItems As ReadOnlyCollection(Of MeasurementItem) = Item(StandardItemTypes.MeasurementId)
            ClearItems()
            AddRange(idItems)
        End Sub

        Protected Overrides Sub ClearItems()
            SyncLock _lockObject
                ' An empty collection is left alone, so no Reset notification is raised for it.
                ' Otherwise handlers are detached while the items are still listed, and the base
                ' clear then raises Reset, which rebuilds the tables from the now empty list.
                If MyBase.Items.Count > 0 Then
                    ResetHelper()
                    MyBase.ClearItems()
                End If
            End SyncLock
        End Sub
#End Region

#Region "Helper"
        Private Sub HandleOriginalItem(index As Integer)

            ' Touches the tables only when index lies within 0..Count-1: with Count 3, index 2
            ' passes (3 <= 3) while index 3 does not, so an out-of-range slot has no old item to
            ' remove.
            If Count > 0 AndAlso index + 1 <= Count Then

                Dim original As MeasurementItem = MyBase.Item(index)

                RemoveFromHelper(original)

            End If
        End Sub

        ''' <summary>
        ''' Positions are recomputed from the current list order; two list items with the same
        ''' triple would make Add throw ArgumentException.
        ''' </summary>
        Private Sub RebuildIndexDictionary()
            '   Rebuild The Index Dictionary from Scratch
            _indexDictionary.Clear()

            For index = 0 To Count - 1
                _indexDictionary.Add(MyBase.Items(index).IdentifierTriple, index)
            Next
        End Sub

        ''' <summary>
        ''' Records the item under its triple and position, appends it to the three reverse lists,
        ''' then attaches its event handlers. If the triple is already present, the triple and
        ''' position entries keep their old values while the reverse lists still get the item.
        ''' </summary>
        Private Sub AddToHelper(newItem As MeasurementItem, index As Integer)
            SyncLock _lockObject

                '   Add element to helper Dictionaries

                '   The Identifier Dictionary maps ItemIdentifiers to certain measurements

                AddToDict(_identifierDictionary, newItem.IdentifierTriple, newItem)

                '   The Index Dictionary maps Item to the current collections index.

                AddToDict(_indexDictionary, newItem.IdentifierTriple, index)

                '   For Reverse search the further dictionaries map Selector Component to Measurements with list


                '   Add to DeviceType Dictionary
                AddListToDict(_deviceTypeDictionary,
                          newItem.IdentifierTriple.DeviceType,
                          newItem)


                '   Add to ItemType Dictionary


                AddListToDict(_itemTypeDictionary,
                          newItem.IdentifierTriple.ItemType,
                          newItem)


                '   Add to SensorType Dictionary
                AddListToDict(_sensorTypeDictionary,
                          newItem.IdentifierTriple.SensorType,
                          newItem)

                '   Add EventHandler
                AddEventHandler(newItem)
            End SyncLock
        End Sub

        ''' <summary>
        ''' Undoes AddToHelper for one item, including detaching its handlers, so a removed or
        ''' replaced item no longer raises the collection event.
        ''' </summary>
        Private Sub RemoveFromHelper(oldItem As MeasurementItem)
            SyncLock _lockObject
                '   Remove element from helper Dictionaries

                '   The Index Dictionary maps Item to the current collections index.
                _indexDictionary.Remove(oldItem.IdentifierTriple)

                '   The Identifier Dictionary maps ItemIdentifiers to certain measurements
                _identifierDictionary.Remove(oldItem.IdentifierTriple)

                '   Remove EventHandler
                RemoveEventHandler(oldItem)

                '   For Reverse search the further dictionaries map Selector Component to Measurements with list


                '   Remove from DeviceType Dictionary
                RemoveFromDict(_deviceTypeDictionary,
                                       oldItem.IdentifierTriple.DeviceType,
                                       oldItem)


                '   Remove from ItemType Dictionary


                RemoveFromDict(_itemTypeDictionary,
                                       oldItem.IdentifierTriple.ItemType,
                                       oldItem)


                '   Remove from SensorType Dictionary


                RemoveFromDict(_sensorTypeDictionary,
                                       oldItem.IdentifierTriple.SensorType,
                                       oldItem)
            End SyncLock
        End Sub

        ''' <summary>
        ''' Handlers are detached first because RemoveAllEventHandler walks the current items; the
        ''' tables are then emptied without touching the list.
        ''' </summary>
        Private Sub ResetHelper()
            SyncLock _lockObject
                RemoveAllEventHandler()
                _deviceTypeDictionary.Clear()
                _itemTypeDictionary.Clear()
                _sensorTypeDictionary.Clear()
                _indexDictionary.Clear()
                _identifierDictionary.Clear()
            End SyncLock
        End Sub

        Private Sub RemoveAllEventHandler()
            ' Walks the read-only view, which reflects the live inner list.
            For Each measurementItem As MeasurementItem In Items
                RemoveEventHandler(measurementItem)
            Next
        End Sub

        Private Sub AddEventHandler(newItem As MeasurementItem)
            AddHandler newItem.AnyPropertyInResultChanged, AddressOf OnAnyPropertyInResultChanged
            AddHandler newItem.PropertyChanged, AddressOf OnPropertyResultChanged
        End Sub

        Private Sub RemoveEventHandler(oldItem As MeasurementItem)
            RemoveHandler oldItem.AnyPropertyInResultChanged, AddressOf OnAnyPropertyInResultChanged
            RemoveHandler oldItem.PropertyChanged, AddressOf OnPropertyResultChanged
        End Sub

        Private Sub OnAnyPropertyInResultChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
            ' Forwards every change the item reports about its result, unfiltered.
            RaiseEvent AnyPropertyInAnyMeasurementItemResultChanged(sender, e)
        End Sub

        Private Sub OnPropertyResultChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs)
            ' Of ordinary property changes, only the one named by PropertyNameResult is forwarded.
            If e.PropertyName = MeasurementItem.PropertyNameResult Then
                RaiseEvent AnyPropertyInAnyMeasurementItemResultChanged(sender, e)
            End If
        End Sub


        ''' <summary>
        ''' ResetHelper detaches all handlers before each item is re-added, so an item never ends up
        ''' with its handlers attached twice.
        ''' </summary>
        Private Sub RebuildHelperDictionaries()
            SyncLock _lockObject
                ResetHelper()

                For index As Integer = 0 To Count - 1
                    AddToHelper(Item(index), index)
                Next
            End SyncLock
        End Sub

        ''' <summary>
        ''' Uses the non-generic IDictionary so one helper serves all three typed tables.
        ''' List.Remove drops the first Equals match, and an emptied list loses its key, so the type
        ''' properties list only types still in use.
        ''' </summary>
        Private Shared Sub RemoveFromDict(dictionary As IDictionary, key As Object, item As MeasurementItem)
            Dim list As List(Of MeasurementItem) = DirectCast(dictionary(key), List(Of MeasurementItem))

            list.Remove(item)

            If list.Count = 0 Then
                dictionary.Remove(key)
            End If
        End Sub

        ''' <summary>
        ''' Creates a list for a key the first time it is seen, then appends; repeated items are
        ''' appended again.
        ''' </summary>
        Private Shared Sub AddListToDict(Of TKey, TValue)(dictionary As IDictionary(Of TKey, List(Of TValue)),
                                                key As TKey,
                                                item As TValue)

            If Not dictionary.ContainsKey(key) Then
                dictionary.Add(key,
                               New List(Of TValue))
            End If

            dictionary.Item(key).Add(item)
        End Sub

        ''' <summary>
        ''' Adds only when the key is absent; an existing entry is kept unchanged.
        ''' </summary>
        Private Shared Sub AddToDict(Of TKey, TValue)(dictionary As IDictionary(Of TKey, TValue),
                                                key As TKey,
                                                item As TValue)

            If Not dictionary.ContainsKey(key) Then
                dictionary.Add(key,
                               item)
            End If
        End Sub

        ''' <summary>
        ''' Reset carries no item details, so the tables are rebuilt from the list; other actions
        ''' are ignored because the overrides have already updated the tables.
        ''' </summary>
        Private Sub MeasurementItemCollectionCollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs) Handles MyBase.CollectionChanged
            Select Case e.Action
                Case NotifyCollectionChangedAction.Reset
                    RebuildHelperDictionaries()
            End Select
        End Sub
#End Region

#Region "Equals Method Implementation for Isolated Scenarios"

        Protected Overrides Sub Dispose(disposing As Boolean)
            ' Detaches this collection from every item so the items no longer call into it.
            Me.RemoveAllEventHandler()
            MyBase.Dispose(disposing)
        End Sub

        ''' <summary>
        ''' Compares two collections for equality.
        ''' </summary>
        ''' <param name="x">First collection to compare.</param>
        ''' <param name="y">Second collection to compare.</param>
        ''' <returns>True, if both collections are equal; False else.</returns>
        Public Overloads Function Equals(x As MeasurementItemCollection, y As MeasurementItemCollection) As Boolean Implements IEqualityComparer(Of MeasurementItemCollection).Equals
            ' Checks run cheapest first: a Nothing y, the same instance, different counts, then
            ' two empty collections, before item counts are compared.
            If y Is Nothing Then
                Return False
            End If

            If ReferenceEquals(x, y) Then
                Return True
            End If

            If x.Count <> y.Count Then
                Return False
            End If

            If x.Count = 0 Then
                Return True
            End If

            ' The helper reports a mismatch, so its result is negated.
            Return Not HaveMismatchedElement(x, y)
        End Function

        ''' <summary>
        ''' Verifies that two collections have the same number of each type of elements and that those counts are not zero. If there are zero of each type of object, the collections are considered to be completely different.
        ''' </summary>
        ''' <param name="first">First collection to compare.</param>
        ''' <param name="second">Second collection to compare.</param>
        ''' <returns>True, if both collections are equal; False else.</returns>
        Private Shared Function HaveMismatchedElement(first As IEnumerable(Of MeasurementItem), second As IEnumerable(Of MeasurementItem)) As Boolean
            ' Nothing items are counted apart because a Dictionary key cannot be Nothing;
            ' differing null counts settle the answer without comparing the dictionaries.
            Dim firstNullCount As Integer
            Dim firstElementCounts As Dictionary(Of MeasurementItem, Integer)
            firstElementCounts = GetElementCounts(first, firstNullCount)

            Dim secondNullCount As Integer
            Dim secondElementCounts As Dictionary(Of MeasurementItem, Integer)
            secondElementCounts = GetElementCounts(second, secondNullCount)

            If firstNullCount <> secondNullCount Then
                Return True
            Else
                Return ValuesAreDifferent(firstElementCounts, secondElementCounts)
            End If
        End Function

        ''' <summary>
        ''' Iterates over one collection and compares it to another element by element for inequality.
        ''' </summary>
        ''' <param name="firstElementCounts">Measurement item occurrences of first collection.</param>
        ''' <param name="secondElementCounts">Measurement item occurrences of second collection.</param>
        ''' <returns>True, if both collections are equal; False else.</returns>
        Private Shared Function ValuesAreDifferent(firstElementCounts As Dictionary(Of MeasurementItem, Integer), secondElementCounts As Dictionary(Of MeasurementItem, Integer)) As Boolean
            ' Only the first collection's keys are checked. Equals has already matched the total
            ' counts, so when every first-side count matches, the second side has no room for
            ' extra items. For example, [A,B,A] against [A,B,B] fails at A with 2 against 1.
            For Each kvp As KeyValuePair(Of MeasurementItem, Integer) In firstElementCounts
                Dim firstElementCountNumber As Integer = kvp.Value
                Dim secondElementCountNumber As Integer
                secondElementCounts.TryGetValue(kvp.Key, secondElementCountNumber)
                If firstElementCountNumber <> secondElementCountNumber Then
                    Return True
                End If
            Next
            Return False
        End Function

        ''' <summary>
        ''' Creates a dictionary with collection items occurrences as key and the number of items as value.
        ''' </summary>
        ''' <param name="enumerable">Collection to create number of elements dictionary of.</param>
        ''' <param name="nullCount">Number of empty collection items.</param>
        ''' <returns>Measurement item occurrences of collection: Key - Number of items / Values - Item.</returns>
        Private Shared Function GetElementCounts(enumerable As IEnumerable(Of MeasurementItem), ByRef nullCount As Integer) As Dictionary(Of MeasurementItem, Integer)
            ' Items are grouped by MeasurementItem's own Equals and GetHashCode; a missing key
            ' gives 0 from TryGetValue, so the first sighting stores 1.
            Dim dictionary = New Dictionary(Of MeasurementItem, Integer)()
            nullCount = 0

            For Each item As MeasurementItem In enumerable
                If item Is Nothing Then
                    nullCount += 1
                Else
                    Dim count As Integer
                    dictionary.TryGetValue(item, count)
                    count += 1
                    dictionary(item) = count
                End If
            Next
            Return dictionary
        End Function

        Public Overloads Function GetHashCode(obj As MeasurementItemCollection) As Integer Implements IEqualityComparer(Of MeasurementItemCollection).GetHashCode
            ' XOR makes the hash independent of order, matching the order-free Equals; equal items
            ' cancel in pairs, so [A,A] hashes to 17.
            Dim hash As Integer = 17

            For Each m As MeasurementItem In obj
                hash = hash Xor m.GetHashCode()
            Next
            Return hash
        End Function

        Public Overrides Function Equals(obj As Object) As Boolean
            ' TryCast yields Nothing for any other type, and Equals then returns False.
            Dim other As MeasurementItemCollection = TryCast(obj, MeasurementItemCollection)
            Return Equals(Me, other)
        End Function

#End Region

    End Class
End Namespace
