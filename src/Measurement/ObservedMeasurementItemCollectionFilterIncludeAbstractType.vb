Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports System.Collections.Specialized

Imports Obdedex.MeasurementFramework.Values
Imports Obdedex.MeasurementFramework.Types
Imports Obdedex.MeasurementFramework.Profiles
Imports Obdedex.MeasurementFramework.Common

Namespace Obdedex.MeasurementFramework.Measurement
    ' hält sich mit den ItemsSources der verwendeten Collections synchron (vs. ObservedMeasurementItemCollectionReadShortcut)

    Public Class ObservedMeasurementItemCollectionFilterIncludeAbstractType
        Inherits ObservedMeasurementItemCollectionFilter

        ''' <summary>
        ''' Set by FilterInclude; while it is Nothing, UpdateCollection leaves the filtered list as it is.
        ''' </summary>
        Private _includes As ObservableCollection(Of AbstractType)

        Public Sub New(measurementItems As MeasurementItemCollection)
            MyBase.New(measurementItems)
        End Sub

        ''' <summary>
        ''' A second call replaces the include list. The handler on the previous list is removed
        ''' first, so that list no longer triggers updates.
        ''' </summary>
        Public Function FilterInclude(includes As ObservableCollection(Of AbstractType)) As MeasurementItemCollection
            If includes Is Nothing Then
                Throw New ArgumentNullException(NameOf(includes))
            End If

            RemoveHandlerIncludesCollectionChanged()

            _includes = includes
            AddHandler _includes.CollectionChanged, AddressOf IncludesCollectionChanged

            UpdateCollection(Me, Nothing)

            Return FilteredMeasurementItems
        End Function

        Protected Overrides Sub UpdateCollection(sender As Object, e As NotifyCollectionChangedEventArgs)
            ' Until FilterInclude sets the include list, a change of the source has nothing to filter.
            If _includes Is Nothing Then Return
            ' The lock keeps concurrent change notifications from interleaving their rebuilds of
            ' the filtered list.
            SyncLock LockObject
                Dim filtered As New List(Of MeasurementItem)

                ' Bulk opeation with multiple collection change events eventually
                For Each type As AbstractType In _includes
                    ' Items are appended per type in include-list order, so a type listed twice
                    ' contributes its items twice.
                    filtered.AddRange(MeasurementItems(type))
                Next

                FilteredMeasurementItems.ClearAndAdd(filtered)
            End SyncLock
        End Sub

        Private Sub IncludesCollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs)
            ' Any change to the include list rebuilds everything; the event details are ignored.
            UpdateCollection(Me, Nothing)
        End Sub

#Region " IDisposable Support "


        ' IDisposable
        Protected Overrides Sub Dispose(disposing As Boolean)
            MyBase.Dispose(disposing)

            RemoveHandlerIncludesCollectionChanged()
        End Sub

#End Region

        Private Sub RemoveHandlerIncludesCollectionChanged()
            If _includes IsNot Nothing Then
                RemoveHandler _includes.CollectionChanged, AddressOf IncludesCollectionChanged
            End If
        End Sub
    End Class
End Namespace
