' Recalculates the algorithm results of an existing measurement in place, using its own uncut wave
' items. Before the new results overwrite old ones, old and new items that share an identifier are
' paired. The pairs are turned into a string by InternalAppendixBuilder and stored as an internal
' appendix item in the same measurement.
Imports Obdedex.MeasurementFramework.Types
Imports Obdedex.MeasurementFramework.Values

Namespace Obdedex.MeasurementFramework.Measurement
    Public Class MeasurementRecalculator
        ''' <summary>
        ''' Unlike extraction, the waves are not cut, and the whole measurement, including
        ''' time-interval items, is the calculation input.
        ''' </summary>
        Public Shared Sub Recalculate(originalMeasurement As SingleMeasurement, configuration As IParametrizeAVirtualMeasurement)
            If originalMeasurement Is Nothing Then Throw New ArgumentNullException("originalMeasurement")
            If configuration Is Nothing Then Throw New ArgumentNullException("configuration")

            Dim waves = From mi As MeasurementItem In originalMeasurement.MeasurementItemCollection
                        Where Not mi Is Nothing AndAlso Not mi.Result Is Nothing AndAlso mi.Result.GetType Is GetType(ValueOfWave)
            Dim newResults = MeasurementCalculator.CalculateAlgorithmResults(originalMeasurement, waves, configuration)

            ' Must run before the AddOrSetRange below, because FindMatches reads the old items
            ' that the new results would otherwise already have replaced.
            AddAppendix(originalMeasurement, newResults)

            originalMeasurement.MeasurementItemCollection.AddOrSetRange(newResults)
        End Sub

        Private Shared Sub AddAppendix(originalMeasurement As SingleMeasurement, newResults As IEnumerable(Of MeasurementItem))
            Dim matches As List(Of Tuple(Of MeasurementItem, MeasurementItem)) = FindMatches(originalMeasurement, newResults)
            ' No appendix item is added or changed when no new result had a predecessor.
            If matches.Count > 0 Then
                Dim appendixInformation As String = Values.InternalAppendixBuilder.GetAppendix(matches)
                Dim value As New ValueOfString(appendixInformation)
                Dim identifier As New MeasurementItemIdentifierTriple(StandardItemTypes.InternalAppendix, StandardSensorTypes.EmptySensor, DeviceType.Empty())
                Dim appendixItem As New MeasurementItem(value, identifier)

                originalMeasurement.MeasurementItemCollection.AddOrSet(appendixItem)
            End If
        End Sub

        ''' <summary>
        ''' Pairs each new result already contained in the collection with the old item found by its
        ''' identifier triple, as (old, new), in the order of the new results.
        ''' </summary>
        Private Shared Function FindMatches(originalMeasurement As SingleMeasurement, newResults As IEnumerable(Of MeasurementItem)) As List(Of Tuple(Of MeasurementItem, MeasurementItem))
            Dim matches As New List(Of Tuple(Of MeasurementItem, MeasurementItem))
            For Each newResult In newResults
                If originalMeasurement.MeasurementItemCollection.ContainsItem(newResult) Then
                    Dim oldItem As MeasurementItem = originalMeasurement.MeasurementItemCollection(newResult.IdentifierTriple)
                    Dim match As New Tuple(Of MeasurementItem, MeasurementItem)(oldItem, newResult)
                    matches.Add(match)
                End If
            Next
            Return matches
        End Function

    End Class
End Namespace
