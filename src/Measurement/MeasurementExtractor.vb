' Builds a new virtual measurement that covers a time window of an existing measurement.
' CreateFromRoi fills an empty measurement in a fixed order: configured item types are cloned,
' then a virtual flag and a link back to the origin are added, then the original's wave items, the
' window duration and its start and end times, then the original's state and health, and finally
' the algorithm results. Only the algorithm calculation sees waves cut to the window; the new
' measurement itself receives the uncut wave items. Every step reads the original and the
' configuration held in the two read-only fields. All duration-related items depend on the
' original having an item of the configured duration type.
Imports System.Collections.ObjectModel
Imports Obdedex.MeasurementFramework.Algorithms.AlgorithmParameterizations
Imports Obdedex.MeasurementFramework.Common

Namespace Obdedex.MeasurementFramework.Measurement

    Public Class MeasurementExtractor

        ''' <summary>
        ''' Source measurement that each build step reads items, state and health from.
        ''' </summary>
        Private ReadOnly _original As SingleMeasurement
        ''' <summary>
        ''' Supplies the item types to clone and the item type that holds the duration, and is
        ''' passed on to the algorithm calculation.
        ''' </summary>
        Private ReadOnly _configuration As IParametrizeAVirtualMeasurement

        ''' <summary>
        ''' Convenience constructor; the null check on the measurement still happens in the
        ''' two-argument overload it chains to.
        ''' </summary>
        Public Sub New(originalMeasurement As SingleMeasurement)
            Me.New(originalMeasurement, New Algorithms.Management.EmptyParametrization())
        End Sub

        Public Sub New(originalMeasurement As SingleMeasurement, configuration As IParametrizeAVirtualMeasurement)
            ' Both arguments are required, so the later steps can use the fields without checking
            ' them for Nothing.
            If originalMeasurement Is Nothing Then Throw New ArgumentNullException("originalMeasurement")
            If configuration Is Nothing Then Throw New ArgumentNullException("configuration")

            _original = originalMeasurement
            _configuration = configuration
        End Sub

        ''' <summary>
        ''' Validates the window, then fills a fresh measurement step by step; the algorithm step
        ''' runs last and adds its results on top of the items set by the earlier steps. Equal start
        ''' and end are accepted and give a zero-length window, e.g. 4.0 to 4.0 yields a duration of
        ''' 0 s. Each call creates a new SingleMeasurement.
        ''' </summary>
        Public Function CreateFromRoi(startTimeInSeconds As Double, endTimeInSeconds As Double) As SingleMeasurement
            ValidateInput(startTimeInSeconds, endTimeInSeconds)

            Dim newMeasurement As New SingleMeasurement()

            ' Cloning runs first, so the flag, link, duration and extraction-time items set
            ' afterwards are written after any cloned items of the same types.
            CloneItems(newMeasurement)
            AddNewItems(newMeasurement)
            AddWave(newMeasurement)
            AddDuration(startTimeInSeconds, endTimeInSeconds, newMeasurement)
            AddExtractionTimes(startTimeInSeconds, endTimeInSeconds, newMeasurement)
            SetStateAndHealth(newMeasurement)
            AddAlgorithmResults(startTimeInSeconds, endTimeInSeconds, newMeasurement)

            Return newMeasurement
        End Function

        ''' <summary>
        ''' The calculation input is not the new measurement. It is a copy of the original without
        ''' time-interval results, plus the extraction start and end times, while the waves are
        ''' passed separately and already cut to the window. The results go into the new
        ''' measurement.
        ''' </summary>
        Private Sub AddAlgorithmResults(startTimeInSeconds As Double, endTimeInSeconds As Double, newMeasurement As SingleMeasurement)
            Dim cuttedWaves As IEnumerable(Of MeasurementItem) = CutWaves(startTimeInSeconds, endTimeInSeconds)
            Dim measurement As SingleMeasurement = GetMeasurementWithoutIntervals(_original)
            ' This gives the calculation input the window bounds; as in the new measurement, they
            ' are only added when the original has a duration item of the configured type.
            AddExtractionTimes(startTimeInSeconds, endTimeInSeconds, measurement)
            CalculateAndAddAlgorithmResults(measurement, newMeasurement, cuttedWaves)
        End Sub

        ''' <summary>
        ''' Keeps every item whose Result runtime type is not exactly ValueOfTimeInterval. The check
        ''' compares types exactly, so a subclass of that type would pass the filter.
        ''' </summary>
        Private Shared Function GetMeasurementWithoutIntervals(measurement As SingleMeasurement) As SingleMeasurement
            Dim result As New SingleMeasurement

            Dim allItemsExceptIntervals As IEnumerable(Of MeasurementItem) = From item As MeasurementItem In measurement.MeasurementItemCollection _
                                                                             Where (Not item.Result.GetType() Is GetType(Values.ValueOfTimeInterval))
            result.MeasurementItemCollection.AddOrSetRange(allItemsExceptIntervals)

            Return result
        End Function

        ''' <summary>
        ''' Rejects only a window whose start lies after its end, and the message gets the negative
        ''' length, e.g. start 5.0 and end 3.0 report -2. Negative times themselves are not checked
        ''' here.
        ''' </summary>
        Private Shared Sub ValidateInput(startTimeInSeconds As Double, endTimeInSeconds As Double)
            If startTimeInSeconds > endTimeInSeconds Then _
                Throw New ArgumentOutOfRangeException("endTimeInSeconds", endTimeInSeconds, String.Format(My.Resources.Strings.VirtualMeasurementCreator_CreateFromRoi_DurationNegative, (endTimeInSeconds - startTimeInSeconds)))
        End Sub

        Private Sub CloneItems(newMeasurement As SingleMeasurement)
            ' Each configured item type is looked up in the original, and each matching item is
            ' cloned before it is set into the new measurement.
            For Each itemType As Types.ItemType In _configuration.ItemTypesToCopy
                ' MeasurementId is never cloned, even when it is configured; the new measurement
                ' refers to an id only through the MeasurementLink item built in GetLinkToOrigin.
                If Not itemType.Equals(Types.StandardItemTypes.MeasurementId) Then
                    For Each itemToClone As MeasurementItem In _original.MeasurementItemCollection(itemType)
                        Dim clone As MeasurementItem = itemToClone.Clone()
                        newMeasurement.SetOrAddMeasurementItem(clone)
                    Next
                End If
            Next
        End Sub

        ''' <summary>
        ''' Adds the two items that mark the result as extracted: a true VirtualMeasurementFlag and
        ''' a MeasurementLink pointing back at its origin.
        ''' </summary>
        Private Sub AddNewItems(measurement As SingleMeasurement)
            AddVirtualMeasurementFlag(measurement)
            LinkToOrigin(measurement)
        End Sub

        Private Shared Sub AddVirtualMeasurementFlag(measurement As SingleMeasurement)
            measurement.SetOrAddMeasurementItem(GetVirtualMeasurementFlag())
        End Sub

        ''' <summary>
        ''' The flag has no sensor or device. IsOriginAlsoExtracted reads this same item type back
        ''' when a later extraction is made from the new measurement.
        ''' </summary>
        Private Shared Function GetVirtualMeasurementFlag() As MeasurementItem
            Dim identifier As New Types.MeasurementItemIdentifierTriple(Types.StandardItemTypes.VirtualMeasurementFlag, _
                                                                        Types.StandardSensorTypes.EmptySensor, _
                                                                        Types.StandardDeviceTypes.Empty)
            Dim value As New Values.ValueOfBoolean(True)
            Return New MeasurementItem(value, identifier)
        End Function

        Private Sub LinkToOrigin(measurement As SingleMeasurement)
            measurement.SetOrAddMeasurementItem(GetLinkToOrigin())
        End Sub

        ''' <summary>
        ''' The link item is always created and returned, but it receives a value only when exactly
        ''' one source id item exists; with none or several it is added with no Result set.
        ''' </summary>
        Private Function GetLinkToOrigin() As MeasurementItem
            Dim identifier As New Types.MeasurementItemIdentifierTriple(Types.StandardItemTypes.MeasurementLink, _
                                                                        Types.StandardSensorTypes.EmptySensor, _
                                                                        Types.StandardDeviceTypes.Empty)

            Dim link As New MeasurementItem(identifier)

            Dim originIdItems As ReadOnlyCollection(Of MeasurementItem)
            ' When the original is itself an extract, its own link is used instead of its id.
            ' Extracting from an extract therefore points back to the same origin as the original,
            ' not to the intermediate measurement.
            If IsOriginAlsoExtracted() Then
                originIdItems = _original.MeasurementItemCollection.Item(Types.StandardItemTypes.MeasurementLink)
            Else
                originIdItems = _original.MeasurementItemCollection.Item(Types.StandardItemTypes.MeasurementId)
            End If

            If originIdItems.Count = 1 Then
                GetAndSetLinkValue(originIdItems, link)
            End If

            Return link
        End Function

        ''' <summary>
        ''' True only when the original has a VirtualMeasurementFlag item; the first such item's
        ''' boolean decides, and an original without that item counts as not extracted.
        ''' </summary>
        Private Function IsOriginAlsoExtracted() As Boolean
            Dim originExtractedCheck As MeasurementItem = (From item As MeasurementItem In _original.MeasurementItemCollection.Item(Types.StandardItemTypes.VirtualMeasurementFlag) _
                                                           Select item).FirstOrDefault

            If originExtractedCheck IsNot Nothing Then
                Return TryCast(originExtractedCheck.Result, Values.ValueOfBoolean).Data
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Copies the id of the first item into a fresh MeasurementId rather than reusing the
        ''' original's value object. If that Result is not a ValueOfMeasurementId, the link stays
        ''' without a value.
        ''' </summary>
        Private Shared Sub GetAndSetLinkValue(originIdItems As IEnumerable(Of MeasurementItem), link As MeasurementItem)
            Dim originId As Values.ValueOfMeasurementId = TryCast(originIdItems.First.Result, Values.ValueOfMeasurementId)
            If originId IsNot Nothing Then
                Dim linkValue As New Values.ValueOfMeasurementId(New Values.MeasurementId(originId.Data.Id))
                link.Result = linkValue
            End If
        End Sub


        ''' <summary>
        ''' Adds the original's wave items uncut. Only items whose Result is exactly ValueOfWave
        ''' qualify, and null items or results are skipped; the window is applied to waves only in
        ''' CutWaves, for the calculation.
        ''' </summary>
        Private Sub AddWave(singleMeasurement As SingleMeasurement)
            Dim waves = From mi As MeasurementItem In _original.MeasurementItemCollection
                        Where Not mi Is Nothing AndAlso Not mi.Result Is Nothing AndAlso mi.Result.GetType Is GetType(Values.ValueOfWave)
            singleMeasurement.MeasurementItemCollection.AddOrSetRange(waves)
        End Sub

        ''' <summary>
        ''' Nothing is added when the original has no item of the configured duration type.
        ''' </summary>
        Private Sub AddDuration(startTimeInSeconds As Double, endTimeInSeconds As Double, newMeasurement As SingleMeasurement)
            Dim originalDurationItem As MeasurementItem = GetOriginalDuration()
            If originalDurationItem IsNot Nothing Then
                Dim durationItem As MeasurementItem = GetDuration(startTimeInSeconds, endTimeInSeconds, originalDurationItem)
                newMeasurement.SetOrAddMeasurementItem(durationItem)
            End If
        End Sub

        Private Function GetOriginalDuration() As MeasurementItem
            'here we allow null
            Return _original.MeasurementItemCollection(_configuration.DurationItemType).FirstOrDefault
        End Function

        ''' <summary>
        ''' The new duration keeps the configured item type and the original duration's sensor and
        ''' device, and its value is the window length in seconds, e.g. start 2.5 and end 7.0 give
        ''' 4.5.
        ''' </summary>
        Private Function GetDuration(startTimeInSeconds As Double, endTimeInSeconds As Double, originalDuration As MeasurementItem) As MeasurementItem
            Dim identifier As New Types.MeasurementItemIdentifierTriple(_configuration.DurationItemType, originalDuration.IdentifierTriple.SensorType, originalDuration.IdentifierTriple.DeviceType)
            Dim value As New Values.ValueOfDouble(endTimeInSeconds - startTimeInSeconds, 4, Units.StandardUnits.Second)
            Return New MeasurementItem(value, identifier)
        End Function

        ''' <summary>
        ''' Used twice: once for the new measurement and once for the calculation input built in
        ''' AddAlgorithmResults.
        ''' </summary>
        Private Sub AddExtractionTimes(startTimeInSeconds As Double, endTimeInSeconds As Double, newMeasurement As SingleMeasurement)
            AddExtractionStartTime(startTimeInSeconds, newMeasurement)
            AddExtractionEndTime(endTimeInSeconds, newMeasurement)
        End Sub

        Private Sub AddExtractionStartTime(time As Double, newMeasurement As SingleMeasurement)
            Dim originalDurationItem As MeasurementItem = GetOriginalDuration()
            If originalDurationItem IsNot Nothing Then
                Dim extractionStartTimeItem As MeasurementItem = GetExtractionTime(time, Types.StandardItemTypes.VirtualMeasurementExtractionStartTime, originalDurationItem)
                newMeasurement.SetOrAddMeasurementItem(extractionStartTimeItem)
            End If
        End Sub

        ''' <summary>
        ''' Extraction-time items reuse the sensor and device of the original duration item, which
        ''' is why both start and end are skipped when that item is missing.
        ''' </summary>
        Private Shared Function GetExtractionTime(time As Double, itemType As Types.ItemType, originalDuration As MeasurementItem) As MeasurementItem
            Dim identifier As New Types.MeasurementItemIdentifierTriple(itemType, originalDuration.IdentifierTriple.SensorType, originalDuration.IdentifierTriple.DeviceType)
            Dim value As New Values.ValueOfDouble(time, 3, Units.StandardUnits.Second)
            Return New MeasurementItem(value, identifier)
        End Function

        Private Sub AddExtractionEndTime(time As Double, newMeasurement As SingleMeasurement)
            Dim originalDurationItem As MeasurementItem = GetOriginalDuration()
            If originalDurationItem IsNot Nothing Then
                Dim extractionEndTimeItem As MeasurementItem = GetExtractionTime(time, Types.StandardItemTypes.VirtualMeasurementExtractionEndTime, originalDurationItem)
                newMeasurement.SetOrAddMeasurementItem(extractionEndTimeItem)
            End If
        End Sub

        ''' <summary>
        ''' State and health are taken from the original as they are at the time of the call.
        ''' </summary>
        Private Sub SetStateAndHealth(singleMeasurement As SingleMeasurement)
            singleMeasurement.SetState(_original.MeasurementState)
            singleMeasurement.SetHealth(_original.MeasurementHealth)
        End Sub

        ''' <summary>
        ''' Each wave item of the original is cut to the window by WaveCutter. The list is filled
        ''' eagerly, so the cutting happens here and not later when the calculator enumerates the
        ''' result.
        ''' </summary>
        Private Function CutWaves(startTimeInSeconds As Double, endTimeInSeconds As Double) As IEnumerable(Of MeasurementItem)
            Dim waves = From mi As MeasurementItem In _original.MeasurementItemCollection
                        Where Not mi Is Nothing AndAlso Not mi.Result Is Nothing AndAlso mi.Result.GetType Is GetType(Values.ValueOfWave)

            Dim cuttedWaves As New List(Of MeasurementItem)()
            For Each wave As MeasurementItem In waves
                cuttedWaves.Add(WaveCutter.Cut(wave, startTimeInSeconds, endTimeInSeconds))
            Next

            Return cuttedWaves
        End Function

        ''' <summary>
        ''' The calculator gets the prepared input, the cut waves and the configuration; its results
        ''' are added to the new measurement last, after all other items.
        ''' </summary>
        Private Sub CalculateAndAddAlgorithmResults(inputMeasurement As SingleMeasurement, newMeasurement As SingleMeasurement, cuttedWaves As IEnumerable(Of MeasurementItem))
            Dim calculatedItems As List(Of MeasurementItem) = MeasurementCalculator.CalculateAlgorithmResults(inputMeasurement, cuttedWaves, _configuration)
            newMeasurement.MeasurementItemCollection.AddOrSetRange(calculatedItems)
        End Sub

    End Class

End Namespace
