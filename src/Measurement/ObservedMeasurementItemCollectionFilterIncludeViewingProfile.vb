' Keeps a filtered collection of the source items whose identifier triples are listed in a viewing
' profile, preserving the source order. FilterInclude listens on two levels. It listens to the
' profile's PropertyChanged and refilters when the Items property is reported changed. It also
' listens to CollectionChanged on the profile's current Items list, which calls UpdateCollection
' directly. Each refilter rebuilds the whole result, and Dispose removes both handlers after the
' base cleanup.
Imports System.ComponentModel
Imports System.Collections.Specialized

Imports Obdedex.MeasurementFramework.Profiles
Imports Obdedex.MeasurementFramework.Common
Imports Obdedex.MeasurementFramework.Types

Namespace Obdedex.MeasurementFramework.Measurement
    ''' <summary>
    ''' Filters the MeasurementItems according to the specification of a ViewingProfile: Includes
    ''' 
    ''' </summary>
    ''' <remarks>hält sich mit den ItemsSources der verwendeten Collections synchron (vs. ObservedMeasurementItemCollectionReadShortcut)</remarks>
    Public Class ObservedMeasurementItemCollectionFilterIncludeViewingProfile
        Inherits ObservedMeasurementItemCollectionFilter

        Private _includesViewingProfile As ViewingProfile
        ''' <summary>
        ''' Stored once so the same delegate instance can later be removed from the profile's item
        ''' list.
        ''' </summary>
        Private ReadOnly _updateDelegate As NotifyCollectionChangedEventHandler = AddressOf UpdateCollection

        Public Sub New(measurementItems As MeasurementItemCollection)
            MyBase.New(measurementItems)
        End Sub

        Public Function FilterInclude(includes As ViewingProfile) As MeasurementItemCollection
            If includes Is Nothing Then
                Throw New ArgumentNullException(NameOf(includes))
            End If

            ' Both removals have to happen while _includesViewingProfile still points at the old
            ' profile; after the assignment below, its handlers could no longer be reached for
            ' detaching.
            RemoveHandlerIncludesViewingProfilePropertyChanged()

            HandleHandlerForProfiles(includes)

            _includesViewingProfile = includes
            AddHandler _includesViewingProfile.PropertyChanged, AddressOf IncludesViewingProfilePropertyChanged

            UpdateCollection(Me, Nothing)

            Return FilteredMeasurementItems
        End Function

        Private Sub RemoveHandlerIncludesViewingProfilePropertyChanged()
            If _includesViewingProfile IsNot Nothing Then
                RemoveHandler _includesViewingProfile.PropertyChanged, AddressOf IncludesViewingProfilePropertyChanged
            End If
        End Sub

        Protected Overrides Sub UpdateCollection(sender As Object, e As NotifyCollectionChangedEventArgs)

            ' Until FilterInclude sets the profile, a change of the source has nothing to filter.
            If _includesViewingProfile Is Nothing Then Return

            ' Order comes from the source, not the profile: source A, B, C with profile C, A
            ' yields A, C.
            Dim filtered = MeasurementItems _
                 .Items _
                 .Where(Function(item As MeasurementItem)
                            Return _includesViewingProfile.Items.Contains(item.IdentifierTriple)
                        End Function) _
                 .ToList()

            FilteredMeasurementItems.ClearAndAdd(filtered)

        End Sub

        Private Sub HandleHandlerForProfiles(includes As ViewingProfile)

            RemoveHandlerViewingProfileItemsCollectionChanged()

            ' DirectCast requires the profile's Items to implement INotifyCollectionChanged.
            AddHandler DirectCast(includes.Items, INotifyCollectionChanged).CollectionChanged, _updateDelegate

        End Sub

        Private Sub RemoveHandlerViewingProfileItemsCollectionChanged()
            If _includesViewingProfile IsNot Nothing Then
                RemoveHandler DirectCast(_includesViewingProfile.Items, INotifyCollectionChanged).CollectionChanged, _updateDelegate
            End If
        End Sub

        ''' <summary>
        ''' Refilters against the profile's current Items when that property is reported changed;
        ''' other property names are ignored.
        ''' </summary>
        Private Sub IncludesViewingProfilePropertyChanged(sender As Object, e As PropertyChangedEventArgs)

            If e.PropertyName = NameOf(ViewingProfile.Items) Then
                UpdateCollection(Me, Nothing)
            End If

        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)

            MyBase.Dispose(disposing)

            RemoveHandlerIncludesViewingProfilePropertyChanged()
            RemoveHandlerViewingProfileItemsCollectionChanged()
        End Sub

    End Class
End Namespace
