Imports System.Collections.ObjectModel
Imports System.Globalization
Imports System.Text
Imports Obdedex.MeasurementFramework.Types

Namespace Obdedex.MeasurementFramework.Formats
    ''' <summary>
    ''' Builds the text the ROI values are copied to the clipboard as: tab separated lines that a
    ''' spreadsheet takes as a table.
    ''' </summary>
    Public NotInheritable Class RoiClipboardContentBuilder

        Private Sub New()
        End Sub

        ''' <summary>
        ''' First the ROI start, end and duration (label, value, unit), then an empty line, then
        ''' one line per ROI value (sensor, label, value, unit), wave by wave in the order of the
        ''' rendered items and, per wave, in the order average, integral, value at begin and at
        ''' end, minimum, maximum, average peak, average kV peak, pulse values. A value belongs to
        ''' a wave when its item type's category is the wave's item type and sensor and device
        ''' match. The returned object's ToString is the text.
        ''' </summary>
        Public Shared Function Build(items As ReadOnlyCollection(Of FormattedMeasurementItemForGraphRepresentation), behavior As RoiBehavior) As Object
            Dim text As New StringBuilder()
            Dim culture = CultureInfo.CurrentCulture

            AppendLine(text, StandardItemTypes.StartTime.LabelResource.Label, behavior.RoiStartTime.ToString(culture), "s")
            AppendLine(text, StandardItemTypes.StopTime.LabelResource.Label, behavior.RoiEndTime.ToString(culture), "s")
            AppendLine(text, StandardItemTypes.Duration.LabelResource.Label, behavior.RoiDuration.Value, behavior.RoiDuration.Unit)
            text.AppendLine()

            Dim valueCollections = {behavior.AverageItems, behavior.IntegralItems, behavior.ValueItemsMinTime, behavior.ValueItemsMaxTime,
                                    behavior.ValueMinItems, behavior.ValueMaxItems, behavior.AveragePeakItems, behavior.AverageKvPeakItems,
                                    behavior.PulseItems}

            For Each graphItem In items
                Dim wave = graphItem.Item.IdentifierTriple
                For Each valueCollection In valueCollections.Where(Function(c) c IsNot Nothing)
                    For Each value In valueCollection.Where(Function(v) BelongsTo(v.Item.IdentifierTriple, wave))
                        AppendLine(text, wave.SensorType.LabelResource.Label, value.Item.IdentifierTriple.ItemType.LabelResource.Label, value.Value, value.Unit)
                    Next
                Next
            Next

            Return text
        End Function

        Private Shared Function BelongsTo(result As MeasurementItemIdentifierTriple, wave As MeasurementItemIdentifierTriple) As Boolean
            Return result.ItemType.Category.Equals(wave.ItemType) AndAlso
                   result.SensorType.Equals(wave.SensorType) AndAlso
                   result.DeviceType.Equals(wave.DeviceType)
        End Function

        Private Shared Sub AppendLine(text As StringBuilder, ParamArray cells As String())
            text.AppendLine(String.Join(vbTab, cells))
        End Sub

    End Class
End Namespace
