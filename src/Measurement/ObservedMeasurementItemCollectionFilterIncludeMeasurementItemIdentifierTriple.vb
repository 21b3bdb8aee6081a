' Keeps a filtered collection of the source items whose identifier triples appear in a
' caller-supplied include list, in that list's order. FilterInclude attaches the list, subscribes
' to its changes and refilters. Every later change to the list refilters from scratch. Dispose
' detaches the list handler after the base cleanup.
Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports System.Collections.Specialized

Imports Obdedex.MeasurementFramework.Values
Imports Obdedex.MeasurementFramework.Types
Imports Obdedex.MeasurementFramework.Profiles
Imports Obdedex.MeasurementFramework.Common

Namespace Obdedex.MeasurementFramework.Measurement
    ''' <summary>
    ''' Filters the MeasurementItems according to a given list of MeasurementItemIdentifierTriple
    ''' </summary>
    ''' <remarks>hält sich mit den ItemsSources der verwendeten Collections synchron (vs. ObservedMeasurementItemCollectionReadShortcut)</remarks>
    Public Class ObservedMeasurementItemCollectionFilterIncludeMeasurementItemIdentifierTriple
        Inherits ObservedMeasurementItemCollectionFilter

        Private _includes As ObservableCollection(Of MeasurementItemIdentifierTriple)

        Public Sub New(measurementItems As MeasurementItemCollection)

            MyBase.new(measurementItems)

        End Sub

        ''' <summary>
        ''' Calling it again swaps lists: the old list's handler is removed first, so only the
        ''' current list drives refiltering, and the same FilteredMeasurementItems instance is
        ''' returned each time.
        ''' </summary>
        Public Function FilterInclude(includes As ObservableCollection(Of MeasurementItemIdentifierTriple)) As MeasurementItemCollection

            If includes Is Nothing Then
                Throw New ArgumentNullException(NameOf(includes))
            End If

            RemoveHandlerIncludesCollectionChanged()
            _includes = includes
            AddHandler _includes.CollectionChanged, AddressOf IncludesCollectionChanged

            UpdateCollection(Me, Nothing)

            Return FilteredMeasurementItems

        End Function

        Private Sub RemoveHandlerIncludesCollectionChanged()
            If _includes IsNot Nothing Then
                RemoveHandler _includes.CollectionChanged, AddressOf IncludesCollectionChanged
            End If
        End Sub

        ''' <summary>
        ''' Triples missing from the source are skipped, and duplicates repeat: includes A, B, A
        ''' with a source holding only A yields A, A.
        ''' </summary>
        Protected Overrides Sub UpdateCollection(sender As Object, e As NotifyCollectionChangedEventArgs)
            ' Until FilterInclude sets the include list, a change of the source has nothing to filter.
            If _includes Is Nothing Then Return
            Dim filtered As New Collection(Of MeasurementItem)

            For Each id As MeasurementItemIdentifierTriple In _includes

                If MeasurementItems.Contains(id) Then
                    filtered.Add(MeasurementItems.Item(id))
                End If

            Next

            FilteredMeasurementItems.ClearAndAdd(filtered)
        End Sub

        ''' <summary>
        ''' Any kind of list change, even a move, triggers a full refilter.
        ''' </summary>
        Private Sub IncludesCollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs)
            UpdateCollection(Me, Nothing)
        End Sub

#Region " IDisposable Support "

        ''' <summary>
        ''' Base cleanup runs first, then the include list handler is detached.
        ''' </summary>
        Protected Overrides Sub Dispose(disposing As Boolean)

            MyBase.Dispose(disposing)

            RemoveHandlerIncludesCollectionChanged()

        End Sub

#End Region

    End Class
End Namespace
