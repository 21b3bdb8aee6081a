Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports System.ComponentModel

Namespace Obdedex.MeasurementFramework.Common

    ''' <summary>
    ''' An observable collection with bulk operations. Each bulk operation changes the inner list
    ''' without notifications and then raises a single Reset (plus PropertyChanged for "Count" and
    ''' "Item[]"). Duplicates are not rejected. Subclasses decide through ContainsItem, AddRangeItem,
    ''' SetRangeItem and IndexOfItem how items are matched, added, replaced and located.
    ''' </summary>
    ''' <typeparam name="T">The type of the items.</typeparam>
    Public Class ObservableCollectionAddRange(Of T)
        Inherits ObservableCollection(Of T)
        Implements IDisposable

        Private Const CountPropertyName As String = "Count"
        Private Const IndexerPropertyName As String = "Item[]"

        ''' <summary>
        ''' Adds all items through AddRangeItem and raises one Reset afterwards.
        ''' </summary>
        ''' <param name="items">The items to add.</param>
        Public Sub AddRange(items As IEnumerable(Of T))
            CheckReentrancy()

            For Each item As T In items
                AddRangeItem(item)
            Next

            RaiseReset()
        End Sub

        ''' <summary>
        ''' Replaces each item the collection already contains (at the position IndexOfItem gives)
        ''' and adds the others through AddRangeItem. One Reset is raised afterwards.
        ''' </summary>
        ''' <param name="items">The items to add or set.</param>
        Public Sub AddOrSetRange(items As IEnumerable(Of T))
            CheckReentrancy()

            For Each item As T In items
                If ContainsItem(item) Then
                    SetRangeItem(IndexOfItem(item), item)
                Else
                    AddRangeItem(item)
                End If
            Next

            RaiseReset()
        End Sub

        ''' <summary>
        ''' Replaces the whole content with the given items and raises one Reset. The items are read
        ''' before the collection is cleared, so they may come from this collection itself.
        ''' </summary>
        ''' <param name="items">The new items.</param>
        Public Sub ClearAndAdd(items As IEnumerable(Of T))
            CheckReentrancy()

            Dim newItems As List(Of T) = items.ToList()
            ClearWithoutNotify()
            For Each item As T In newItems
                AddRangeItem(item)
            Next

            RaiseReset()
        End Sub

        ''' <summary>
        ''' Removes all items without raising any notification.
        ''' </summary>
        Public Overridable Sub ClearWithoutNotify()
            CheckReentrancy()
            Me.Items.Clear()
        End Sub

        ''' <summary>
        ''' Tells whether AddOrSetRange replaces the item instead of adding it.
        ''' </summary>
        ''' <param name="newItem">The item to look for.</param>
        ''' <returns>True when the collection contains the item.</returns>
        Public Overridable Function ContainsItem(newItem As T) As Boolean
            Return Me.Contains(newItem)
        End Function

        ''' <summary>
        ''' Adds one item of a bulk operation to the inner list, without notification.
        ''' </summary>
        ''' <param name="newItem">The item to add.</param>
        Protected Overridable Sub AddRangeItem(newItem As T)
            Me.Items.Add(newItem)
        End Sub

        ''' <summary>
        ''' Replaces one item of a bulk operation in the inner list, without notification.
        ''' </summary>
        ''' <param name="index">The position of the item to replace.</param>
        ''' <param name="newItem">The replacing item.</param>
        Protected Overridable Sub SetRangeItem(index As Integer, newItem As T)
            Me.Items(index) = newItem
        End Sub

        ''' <summary>
        ''' The position at which AddOrSetRange replaces a contained item.
        ''' </summary>
        ''' <param name="itemToReplace">The item to locate.</param>
        ''' <returns>The index of the item, or -1.</returns>
        Public Overridable Function IndexOfItem(itemToReplace As T) As Integer
            Return Me.IndexOf(itemToReplace)
        End Function

        Private Sub RaiseReset()
            OnPropertyChanged(New PropertyChangedEventArgs(CountPropertyName))
            OnPropertyChanged(New PropertyChangedEventArgs(IndexerPropertyName))
            OnCollectionChanged(New NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Reset))
        End Sub

#Region "IDisposable"

        ''' <summary>
        ''' The base collection holds no handlers on other objects and nothing to free; subclasses
        ''' detach their own handlers here.
        ''' </summary>
        ''' <param name="disposing">True when called from Dispose().</param>
        Protected Overridable Sub Dispose(disposing As Boolean)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

#End Region

    End Class

End Namespace
