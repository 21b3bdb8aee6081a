Imports System.ComponentModel
Imports System.Collections.Specialized
Imports Obdedex.MeasurementFramework.Measurement
Imports Obdedex.MeasurementFramework.Types

Namespace Obdedex.MeasurementFramework.Profiles

    ''' <summary>
    ''' Class which supplies a <see cref="SingleMeasurement"/>/<see cref="ViewingProfile"/> pair to a UI (e.g. in master - detail scenario),  
    ''' where changes by either change notification object are updated correctly (e.g. the impact of a profile change results in regeneration of the detail items).
    ''' </summary>
    Public Class MeasurementDisplayProfilePair
        Implements INotifyPropertyChanged, IDisposable

        Sub New()
        End Sub

        Public Event PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

        Private _displayProfile As ViewingProfile
        Private _measurement As SingleMeasurement

        Public Property Profile As ViewingProfile
            Get
                Return _displayProfile
            End Get
            Set(value As ViewingProfile)
                ' Equals compares Id only, so assigning another instance with the same Id is
                ' ignored and the handler stays on the current instance.
                If _displayProfile Is Nothing OrElse Not (_displayProfile.Equals(value)) Then
                    SetProfileAndRaiseUpdateNotifications(value)
                End If
            End Set
        End Property

        Public Property Measurement As SingleMeasurement
            Get
                Return _measurement
            End Get
            Set(value As SingleMeasurement)
                ' Compared by reference: any other instance replaces the current one, and
                ' assigning Nothing while already Nothing still recomputes the items and raises
                ' Measurement.
                If _measurement Is Nothing OrElse Not (_measurement Is value) Then
                    SetMeasurementAndRaiseUpdateNotifications(value)
                End If
            End Set
        End Property

        Private _profileMeasurementItems As New MeasurementItemCollection

        Public Property ProfileMeasurementItems As MeasurementItemCollection
            Get
                Return _profileMeasurementItems
            End Get
            Private Set(value As MeasurementItemCollection)
                ' When no collection is stored, any value is taken and announced.
                If _profileMeasurementItems Is Nothing OrElse Not (_profileMeasurementItems.Equals(value)) Then
                    SetProfileMeasurementItemsAndRaiseUpdateNotifications(value)
                End If
            End Set
        End Property

        Private Sub SetProfileMeasurementItemsAndRaiseUpdateNotifications(value As MeasurementItemCollection)
            ' The replaced collection is disposed, so its items drop their handlers on it.
            If _profileMeasurementItems IsNot Nothing Then _profileMeasurementItems.Dispose()
            _profileMeasurementItems = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ProfileMeasurementItems"))
        End Sub

        Private Sub SetProfileAndRaiseUpdateNotifications(value As ViewingProfile)
            ' remove event handler for profile item changes from current profile
            If (_displayProfile IsNot Nothing) Then
                RemoveHandler DirectCast(_displayProfile.Items, INotifyCollectionChanged).CollectionChanged, _onProfileItemsChangedDelegate
            End If

            _displayProfile = value

            ' install event handler for profile item changes for onwards profile 
            If (_displayProfile IsNot Nothing) Then
                AddHandler DirectCast(_displayProfile.Items, INotifyCollectionChanged).CollectionChanged, _onProfileItemsChangedDelegate
            End If

            ' Items are recomputed before Profile is raised, so listeners handling that
            ' notification already see the matching ProfileMeasurementItems.
            UpdateProfileMeasurementItems()

            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Profile"))
        End Sub

        Private Sub SetMeasurementAndRaiseUpdateNotifications(value As SingleMeasurement)
            ' A measurement without an item collection gets no handler, so only profile changes or
            ' a swap refresh the items for it.
            If (_measurement IsNot Nothing AndAlso _measurement.MeasurementItemCollection IsNot Nothing) Then
                ' remove event handler for measurement item changes from current profile
                RemoveHandler _measurement.MeasurementItemCollection.CollectionChanged, _onMeasurementItemsChangedDelegate
            End If
            _measurement = value

            If (_measurement IsNot Nothing AndAlso _measurement.MeasurementItemCollection IsNot Nothing) Then
                ' add event handler for measurement item changes for onwards measurement
                AddHandler _measurement.MeasurementItemCollection.CollectionChanged, _onMeasurementItemsChangedDelegate
            End If

            ' Same order as for the profile: recompute, then notify.
            UpdateProfileMeasurementItems()
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Measurement"))
        End Sub

        ''' <summary>
        ''' No profile gives an empty collection; a profile without a measurement gives one filler
        ''' per profile position; otherwise the measurement items are mapped onto the profile.
        ''' </summary>
        Private Sub UpdateProfileMeasurementItems()
            If (_displayProfile IsNot Nothing) Then
                If (_measurement Is Nothing) Then
                    ProfileMeasurementItems = GetProfileItems(_displayProfile)
                Else
                    ProfileMeasurementItems = GetProfileItems(_measurement.MeasurementItemCollection, _displayProfile)
                End If
            Else
                ProfileMeasurementItems = New MeasurementItemCollection
            End If
        End Sub

        ''' <summary>
        ''' Project measurement items to one corresponding to a given profile
        ''' </summary>
        ''' <remarks>
        ''' Fillers are not included, if item does not exist at same profile location in measurement
        ''' </remarks>
        Private Shared Function GetProfileItems(measurementItemCollection As MeasurementItemCollection, profile As ViewingProfile) As MeasurementItemCollection
            With New ItemProfileMapper(measurementItemCollection, profile)
                ' The items are copied into a collection of their own before the mapper is
                ' disposed, since disposing it detaches the handlers of its own collection.
                GetProfileItems = New MeasurementItemCollection
                GetProfileItems.AddRange(.ItemsFriend)
                .Dispose()
            End With
        End Function

        Private Shared Function GetProfileItems(profile As ViewingProfile) As MeasurementItemCollection
            GetProfileItems = New MeasurementItemCollection
            For Each profilePosition In profile.Items
                GetProfileItems.AddOrSet(CreateFillerItem(profilePosition))
            Next
        End Function

        Private Shared Function CreateFillerItem(id As MeasurementItemIdentifierTriple) As MeasurementItem
            Return New MeasurementItem(id)
        End Function

        ''' <summary>
        ''' The same stored delegates go to AddHandler and RemoveHandler, so each swap detaches
        ''' exactly what was attached.
        ''' </summary>
        Private ReadOnly _onMeasurementItemsChangedDelegate As NotifyCollectionChangedEventHandler = AddressOf OnMeasurementItemsChanged
        Private ReadOnly _onProfileItemsChangedDelegate As NotifyCollectionChangedEventHandler = AddressOf OnProfileItemsChanged

        Private Sub OnProfileItemsChanged(sender As Object, e As NotifyCollectionChangedEventArgs)
            UpdateProfileMeasurementItems()
        End Sub

        Private Sub OnMeasurementItemsChanged(sender As Object, e As NotifyCollectionChangedEventArgs)
            UpdateProfileMeasurementItems()
        End Sub

        Private _disposedValue As Boolean ' To detect redundant calls

        ' IDisposable
        Protected Overridable Sub Dispose(disposing As Boolean)
            If Not _disposedValue Then
                If disposing Then
                    ProfileMeasurementItems.Dispose()
                End If

                ' Clearing both sources detaches every collection handler; each assignment still
                ' raises PropertyChanged and rebuilds the items.
                Me.Profile = Nothing
                Me.Measurement = Nothing
                Me.ProfileMeasurementItems = Nothing
            End If
            ' Set even when already disposed, so repeated calls do nothing.
            _disposedValue = True
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

    End Class

End Namespace
