' Keeps one AutoProfile in line with the current sensors and measurement characteristic. Each
' public Adjust call gets a characteristic from the evaluator, unless the caller supplies one, and
' asks the mapper for a target profile. That target is then copied into the owned AutoProfile in
' three steps. First, items whose item, sensor or device type appears in DoNotIncludeTypes are
' dropped. Next, the remaining items are exchanged for their configured preferred item types.
' Finally, rows and columns are taken over. The target profile is only read here, and only the
' AutoProfile exposed through Profile changes.
Imports System.Collections.ObjectModel
Imports Obdedex.MeasurementFramework.Measurement
Imports Obdedex.MeasurementFramework.Types

Namespace Obdedex.MeasurementFramework.Profiles
    Public Class AutomaticProfileAdjuster
        Implements IAdjustTheAutoProfile

        ''' <summary>
        ''' Profile that can be changed automatically, according to the measurements or other information.
        ''' </summary>
        Private ReadOnly _profile As AutoProfile

        Private ReadOnly _profileFactory As MeasurementPropertiesToProfileMapper

        Private ReadOnly _characteristicEvaluator As MeasurementCharacteristicEvaluator

        Private Const MammoModalityString As String = "Mammo"

        ''' <summary>
        ''' Callers get the same AutoProfile instance that every adjustment changes in place, so a
        ''' reference held to it reflects later adjustments.
        ''' </summary>
        Public ReadOnly Property Profile As ViewingProfile Implements IAdjustTheAutoProfile.Profile
            Get
                Return _profile
            End Get
        End Property

        Public Sub New(autoProfile As AutoProfile,
                       profileFactory As MeasurementPropertiesToProfileMapper,
                       characteristicEvaluator As MeasurementCharacteristicEvaluator)
            ' All three dependencies are required, so the Adjust methods can use them without
            ' further null checks.
            If autoProfile Is Nothing Then Throw New ArgumentNullException(NameOf(autoProfile))
            If characteristicEvaluator Is Nothing Then Throw New ArgumentNullException(NameOf(characteristicEvaluator))
            If profileFactory Is Nothing Then Throw New ArgumentNullException(NameOf(profileFactory))

            _profile = autoProfile
            _profileFactory = profileFactory
            _characteristicEvaluator = characteristicEvaluator
        End Sub

        Public Sub New(profileFactory As MeasurementPropertiesToProfileMapper)
            ' The default setup is a new AutoProfile named "Auto Profile", plus an evaluator built
            ' from the standard Modality, Duration and Generic item types and the Mammo modality
            ' text.
            Me.New(New AutoProfile(New ViewingProfileData() With {.Name = "Auto Profile"}),
                   profileFactory,
                   New MeasurementCharacteristicEvaluator(StandardItemTypes.Modality,
                                                          StandardItemTypes.Duration,
                                                          StandardItemTypes.Generic,
                                                          MammoModalityString))
        End Sub

        Public Sub AdjustProfileToSensors(sensors As IEnumerable(Of SensorType),
                                          measurements As IEnumerable(Of SingleMeasurement)) Implements IAdjustTheAutoProfile.AdjustProfileToSensors
            ' A Nothing sensor list is ignored, and the profile keeps its current content. A
            ' Nothing measurement list is passed on to the evaluator unchecked.
            If sensors Is Nothing Then Return
            Dim mode = _characteristicEvaluator.GetCharacteristic(measurements)
            AdjustProfileToSensors(sensors,
                                   mode)
        End Sub

        Public Sub AdjustProfileToSensors(sensors As IEnumerable(Of SensorType),
                                          mode As MeasurementCharacteristic) Implements IAdjustTheAutoProfile.AdjustProfileToSensors
            If sensors Is Nothing Then Return

            ' The sensors are materialized into a read-only snapshot, so the mapper sees a fixed
            ' list even if the source is a lazy query.
            Dim sensorTypeCollection = New ReadOnlyCollection(Of SensorType)(sensors.ToList())
            Dim newProfile As ViewingProfile = _profileFactory.GetProfile(sensorTypeCollection, mode)
            AdjustToTargetProfile(newProfile)
        End Sub

        ''' <summary>
        ''' Adjust the profile to the given measurement
        ''' </summary>
        ''' <param name="measurement">Measurement</param>
        ''' <param name="sensors">List of sensors to be used for the evaluation of the measurement type, subset of the measurement's sensor types.</param>
        Public Sub AdjustProfileToMeasurement(measurement As SingleMeasurement,
                                              sensors As IEnumerable(Of SensorType)) Implements IAdjustTheAutoProfile.AdjustProfileToMeasurement
            ' If either argument is Nothing the call does nothing, rather than throwing an
            ' exception.
            If measurement Is Nothing OrElse sensors Is Nothing Then Return

            TryToAdjustProfile(measurement,
                               sensors)
        End Sub

        Public Sub AdjustProfileToMeasurement(measurement As SingleMeasurement) Implements IAdjustTheAutoProfile.AdjustProfileToMeasurement
            If measurement Is Nothing Then Return

            ' Without an explicit subset, every sensor type of the measurement's item collection
            ' takes part in the lookup.
            Dim sensors = measurement.MeasurementItemCollection.SensorTypes
            TryToAdjustProfile(measurement,
                               sensors)
        End Sub

        Private Sub TryToAdjustProfile(measurement As SingleMeasurement,
                                       sensors As IEnumerable(Of SensorType))
            ' The characteristic is taken from this single measurement. Together with the sensors
            ' it selects the target profile, and the mapper falls back to a default profile when
            ' there is no exact match.
            Dim mode As MeasurementCharacteristic = _characteristicEvaluator.GetCharacteristic(measurement)
            Dim newProfile As ViewingProfile = _profileFactory.GetProfile(sensors,
                                                                          mode)
            AdjustToTargetProfile(newProfile)
        End Sub

        Private Sub AdjustToTargetProfile(targetProfile As ViewingProfile)
            ' The order of steps matters. Excluded types are removed first, and only the surviving
            ' items are exchanged for preferred types, so a preferred replacement is not checked
            ' against DoNotIncludeTypes. ToList copies the target's items, so FilterItems removes
            ' entries from the copy and not from the target profile.
            Dim filteredItems As IEnumerable(Of MeasurementItemIdentifierTriple) = FilterItems(targetProfile.Items.ToList())

            filteredItems = ExchangeItemsWithPreferredOnes(filteredItems)

            _profile.SetIdentifier(filteredItems)
            ' Grid size is copied after the items, through the Friend setters of
            ' ModifiableViewingProfile.
            _profile.Rows = targetProfile.Rows
            _profile.Columns = targetProfile.Columns
        End Sub

        ''' <summary>
        ''' The list is returned by reference. Callers configure exclusions by adding to it, and the
        ''' exclusions apply from the next adjustment on.
        ''' </summary>
        Public ReadOnly Property DoNotIncludeTypes As IList(Of AbstractType) Implements IAdjustTheAutoProfile.DoNotIncludeTypes
            Get
                Return _filterTypes
            End Get
        End Property

        Private ReadOnly _filterTypes As New List(Of AbstractType)

        ''' <summary>
        ''' Maps an item type to the item type that should replace it. Like DoNotIncludeTypes, it is
        ''' configured by changing the returned dictionary directly.
        ''' </summary>
        Public ReadOnly Property PreferredItemTypes As Dictionary(Of ItemType, ItemType) Implements IAdjustTheAutoProfile.PreferredItemTypes
            Get
                Return _preferredItemTypes
            End Get
        End Property

        Private ReadOnly _preferredItemTypes As New Dictionary(Of ItemType, ItemType)()

        Private Function ExchangeItemsWithPreferredOnes(filteredItems As IEnumerable(Of MeasurementItemIdentifierTriple)) As IEnumerable(Of MeasurementItemIdentifierTriple)
            ' With no preferences configured, the filtered list is returned as it is and no copy
            ' is made.
            If PreferredItemTypes.Count = 0 Then Return filteredItems

            Dim results As New List(Of MeasurementItemIdentifierTriple)
            ' Each position yields exactly one result entry, so the output has the same length and
            ' order as the input.
            For index As Integer = 0 To filteredItems.Count - 1
                Dim item As MeasurementItemIdentifierTriple = filteredItems.ElementAtOrDefault(index)
                ReplaceItemWithPreferredIfAvailable(filteredItems,
                                                    item,
                                                    results)
            Next
            Return results
        End Function

        Private Sub ReplaceItemWithPreferredIfAvailable(originals As IEnumerable(Of MeasurementItemIdentifierTriple),
                                                        originalItem As MeasurementItemIdentifierTriple,
                                                        results As List(Of MeasurementItemIdentifierTriple))
            Dim toStore As MeasurementItemIdentifierTriple = originalItem
            Dim newItem As MeasurementItemIdentifierTriple = TryGetNewItem(originalItem)
            ' The replacement is skipped when the original filtered list already holds the new
            ' triple. Example: with X mapped to Y, and both (X, S, D) and (Y, S, D) present, (X,
            ' S, D) is kept. The check looks at the originals, not at the results built so far.
            If newItem IsNot Nothing AndAlso Not originals.Contains(newItem) Then
                toStore = newItem
            End If

            results.Add(toStore)
        End Sub

        Private Function TryGetNewItem(originalItem As MeasurementItemIdentifierTriple) As MeasurementItemIdentifierTriple
            ' An item type with no preference yields Nothing, and the caller then keeps the
            ' original item.
            If Not PreferredItemTypes.ContainsKey(originalItem.ItemType) Then
                Return Nothing
            End If

            Return GetNewItem(originalItem)
        End Function

        Private Function GetNewItem(originalItem As MeasurementItemIdentifierTriple) As MeasurementItemIdentifierTriple
            Dim newItemType As ItemType = PreferredItemTypes(originalItem.ItemType)
            ' Only the item type is swapped. The sensor and device types carry over from the
            ' original triple.
            Return New MeasurementItemIdentifierTriple(newItemType,
                                                       originalItem.SensorType,
                                                       originalItem.DeviceType)
        End Function

        Private Function FilterItems(triples As List(Of MeasurementItemIdentifierTriple)) As IEnumerable(Of MeasurementItemIdentifierTriple)
            Dim toRemove As New List(Of MeasurementItemIdentifierTriple)
            ' An item is removed when any of its three types equals an excluded type, so one
            ' AbstractType can exclude items by item, sensor or device type. Matches are collected
            ' first and removed afterwards, because removing inside the query would change the
            ' list while it is being enumerated.
            For Each type As AbstractType In _filterTypes
                toRemove.AddRange(triples.Where(Function(element) type.Equals(element.ItemType) OrElse
                                                                          type.Equals(element.SensorType) OrElse
                                                                          type.Equals(element.DeviceType)))
            Next

            For Each removeItem As MeasurementItemIdentifierTriple In toRemove
                ' Each queued entry removes one equal occurrence. The input list itself is changed
                ' and then returned.
                triples.Remove(removeItem)
            Next

            Return triples
        End Function
    End Class
End Namespace
