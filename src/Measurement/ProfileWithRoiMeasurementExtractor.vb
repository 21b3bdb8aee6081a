' Turns one profile measurement into up to three ROI measurements. CreateRoiMeasurements first
' asks HasMeasurementValidRoi whether combo mode, a profile ROI flag or an extended-measurement
' flag is set. It then tries ROI slots 1, 2 and 3 in turn with one shared MeasurementExtractor. A
' slot yields a measurement only when its start, end and duration items exist and the duration is
' a positive double. The new measurement is cut out by start and end time and then receives the
' configured original items under new item types, with all item types taken from the configuration
' given to the constructor.
Imports System.Collections.ObjectModel
Imports Obdedex.MeasurementFramework.Types
Imports Obdedex.MeasurementFramework.Values

Namespace Obdedex.MeasurementFramework.Measurement
    Public Class ProfileWithRoiMeasurementExtractor

        Private ReadOnly _configuration As IParametrizeAProfileWithRoiVirtualMeasurement

        Public Sub New(configuration As IParametrizeAProfileWithRoiVirtualMeasurement)
            If configuration Is Nothing Then
                Throw New ArgumentNullException(NameOf(configuration))
            End If
            Me._configuration = configuration
        End Sub

        Public Function CreateRoiMeasurements(originalMeasurement As SingleMeasurement) As IEnumerable(Of SingleMeasurement)
            If originalMeasurement Is Nothing Then
                Throw New ArgumentNullException(NameOf(originalMeasurement))
            End If

            ' When no flag is set the result is an empty list, never Nothing.
            If Not HasMeasurementValidRoi(originalMeasurement) Then
                Return New List(Of SingleMeasurement)
            End If

            Dim result As New List(Of SingleMeasurement)
            Dim creator As New MeasurementExtractor(originalMeasurement, Me._configuration)

            ' Slots are tried in order 1, 2, 3 and absent slots are skipped, so a list position
            ' does not equal a slot number; with only slots 2 and 3 present the list has two
            ' entries.
            ExtractRoiMeasurement(originalMeasurement,
                                  result,
                                  Me._configuration.StartTimeRoi1ItemType,
                                  Me._configuration.EndTimeRoi1ItemType,
                                  Me._configuration.DurationRoi1ItemType,
                                  Me._configuration.Roi1ItemTypesToMap,
                                  creator)
            ExtractRoiMeasurement(originalMeasurement,
                                  result,
                                  Me._configuration.StartTimeRoi2ItemType,
                                  Me._configuration.EndTimeRoi2ItemType,
                                  Me._configuration.DurationRoi2ItemType,
                                  Me._configuration.Roi2ItemTypesToMap,
                                  creator)
            ExtractRoiMeasurement(originalMeasurement,
                                  result,
                                  Me._configuration.StartTimeRoi3ItemType,
                                  Me._configuration.EndTimeRoi3ItemType,
                                  Me._configuration.DurationRoi3ItemType,
                                  Me._configuration.Roi3ItemTypesToMap,
                                  creator)

            Return result
        End Function

        Private Sub ExtractRoiMeasurement(originalMeasurement As SingleMeasurement,
                                          resultRois As List(Of SingleMeasurement),
                                          roiStartTimeItemType As ItemType,
                                          roiEndTimeItemType As ItemType,
                                          roiDurationItemType As ItemType,
                                          itemTypesMap As IReadOnlyCollection(Of
                                          (SourceType As ItemType,
                                          DestinationType As ItemType)),
                                          creator As MeasurementExtractor)

            Dim originalCollection As MeasurementItemCollection =
                    originalMeasurement.MeasurementItemCollection
            ' AndAlso short-circuits, so the duration item is read only once all three types are
            ' present. A duration of 0 or a non-double result skips the slot, and only the first
            ' item of each type is used.
            Dim containsRoi As Boolean =
                    originalCollection.ItemTypes.Contains(roiStartTimeItemType) AndAlso
                    originalCollection.ItemTypes.Contains(roiEndTimeItemType) AndAlso
                    originalCollection.ItemTypes.Contains(roiDurationItemType) AndAlso
                    TypeOf originalCollection(roiDurationItemType).First.Result Is ValueOfDouble AndAlso
                    (CType(originalCollection(roiDurationItemType).First.Result,
                           ValueOfDouble)).Data >
                    0
            If containsRoi Then

                Dim startTimeItem As MeasurementItem = originalCollection(roiStartTimeItemType).First
                Dim endTimeItem As MeasurementItem = originalCollection(roiEndTimeItemType).First

                ' Start and end results are cast without a type check, so they must hold
                ' ValueOfDouble or an InvalidCastException is thrown.
                Dim startTime As Double = (CType(startTimeItem.Result, ValueOfDouble)).Data
                Dim endTime As Double = (CType(endTimeItem.Result, ValueOfDouble)).Data

                Dim roiMeasurement = creator.CreateFromRoi(startTime, endTime)
                MapRoiResultsToMainResults(originalMeasurement, roiMeasurement, itemTypesMap)
                ' The first pre-main-signal interval item is carried over only when
                ' OnlyContainsItemOfCategory holds for the extended-measurement type and such an
                ' item exists; FirstOrDefault avoids an exception when none does.
                If (originalCollection.OnlyContainsItemOfCategory(Me._configuration.IsExtendedMeasurementItemType) AndAlso
                    originalCollection(Me._configuration.PreMainSignalIntervalItemType).FirstOrDefault IsNot Nothing) Then
                    roiMeasurement.SetOrAddMeasurementItem(originalCollection(Me._configuration.PreMainSignalIntervalItemType).First)

                End If
                resultRois.Add(roiMeasurement)
            End If
        End Sub

        ''' <summary>
        ''' For each mapping whose source type is present, every original item of that type goes to
        ''' the ROI measurement's manipulator under the destination type, with the item's own sensor
        ''' type, device type and result. Mappings whose source type is absent are ignored.
        ''' </summary>
        Private Shared Sub MapRoiResultsToMainResults(
            originalMeasurement As SingleMeasurement,
            roiMeasurement As SingleMeasurement,
            itemTypesMap As IReadOnlyCollection(Of (SourceType As ItemType, DestinationType As ItemType)))

            Dim roiManipulator As MeasurementManipulator = New MeasurementManipulator(roiMeasurement)
            For Each mapping In itemTypesMap
                If originalMeasurement.MeasurementItemCollection.ItemTypes.Contains(mapping.SourceType) Then
                    Dim originalItems As ReadOnlyCollection(Of MeasurementItem) = originalMeasurement.MeasurementItemCollection(mapping.SourceType)

                    For Each originalItem In originalItems
                        roiManipulator.GetOrCreateItemWithValue(
                            mapping.DestinationType,
                            originalItem.IdentifierTriple.SensorType,
                            originalItem.IdentifierTriple.DeviceType,
                            originalItem.Result)
                    Next
                End If
            Next
        End Sub

        ''' <summary>
        ''' Each flag stays False when its item type is missing; flag items that are present must
        ''' hold ValueOfBoolean, since they are cast without a check.
        ''' </summary>
        Private Function HasMeasurementValidRoi(originalMeasurement As SingleMeasurement) As Boolean


            Dim isComboModeEnabled = False
            Dim profileContainsRoi = False
            Dim hasExtendedItems = False


            If originalMeasurement.MeasurementItemCollection.ItemTypes.Contains(Me._configuration.IsComboModeEnabledItemType) Then
                isComboModeEnabled = (CType(originalMeasurement.MeasurementItemCollection(Me._configuration.IsComboModeEnabledItemType).First.Result,
                        ValueOfBoolean)).Data
            End If


            If originalMeasurement.MeasurementItemCollection.ItemTypes.Contains(Me._configuration.HasProfileRoiItemType) Then
                profileContainsRoi = (CType(originalMeasurement.MeasurementItemCollection(Me._configuration.HasProfileRoiItemType).First.Result,
                        ValueOfBoolean)).Data
            End If

            If originalMeasurement.MeasurementItemCollection.ItemTypes.Contains(Me._configuration.IsExtendedMeasurementItemType) Then
                Dim extendedItem As MeasurementItem = originalMeasurement.MeasurementItemCollection(Me._configuration.IsExtendedMeasurementItemType).First

                ' OrElse skips reading the extended flag when the profile ROI flag is already
                ' True.
                hasExtendedItems = profileContainsRoi OrElse (CType(extendedItem.Result,
                                                                        ValueOfBoolean)).Data
            End If

            ' Any one flag is enough: for example, combo mode on with no ROI flags still returns
            ' True, and the slots then decide one by one whether anything is extracted.
            Return isComboModeEnabled Or profileContainsRoi Or hasExtendedItems

        End Function

    End Class
End Namespace
