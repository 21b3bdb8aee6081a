Imports Obdedex.MeasurementFramework.Types

Namespace Obdedex.MeasurementFramework.Formats.Rendering.ROI.RoiValuesCalculator
    ''' <summary>
    ''' Builds the labels and item types of ROI results per source wave. Every label and item type
    ''' is created once and then returned again, so the result triples stay the same on every ROI
    ''' update. The members may be called from any thread.
    ''' </summary>
    Public NotInheritable Class ItemTypeCacher

        Private Shared ReadOnly SyncRoot As New Object()

        ''' <summary>
        ''' Holds the texts of every label built here. Each identifier is written only once.
        ''' </summary>
        Private Shared ReadOnly Labels As New FixedLabelResourceManager()

        Private Shared ReadOnly CreatedLabels As New HashSet(Of String)()

        ''' <summary>
        ''' Keyed by label identifier and category id.
        ''' </summary>
        Private Shared ReadOnly ItemTypes As New Dictionary(Of Tuple(Of String, Guid), ItemType)()

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Returns the label of a result computed from a wave of the source item type. The result
        ''' label's texts go in front of the source texts: the result label "Average" and the
        ''' source label "Dose rate" give "Average Dose rate". The identifier is the result
        ''' identifier, an underscore and the source identifier.
        ''' </summary>
        Public Shared Function GetLabel(sourceItemType As ItemType, resultLabel As LabelResource) As LabelResource
            Dim affixes = GetPostPrefixes(resultLabel)
            Dim source = sourceItemType.LabelResource
            Dim identifier = affixes.IdPrefix & source.Identifier

            SyncLock SyncRoot
                ' The texts are read once, in the culture current at the first request.
                If Not CreatedLabels.Contains(identifier) Then
                    Labels.AddOrSetLabel(identifier,
                                         affixes.NormalPrefix & source.Label & affixes.NormalPostfix,
                                         affixes.LongPrefix & source.LabelLong & affixes.LongPostfix,
                                         affixes.ShortPrefix & source.LabelShort & affixes.ShortPostfix,
                                         affixes.DescriptionPrefix & source.Description)
                    CreatedLabels.Add(identifier)
                End If
            End SyncLock

            Return Labels.LabelResource(identifier)
        End Function

        ''' <summary>
        ''' Returns the item type for the label in the category. The first request creates it with
        ''' a new id; every later request with the same label identifier and category id returns
        ''' that same instance.
        ''' </summary>
        Public Shared Function GetOrCreateItemType(label As LabelResource, category As ItemTypeCategory) As ItemType
            Dim key = Tuple.Create(label.Identifier, category.Id)
            Dim itemType As ItemType = Nothing

            SyncLock SyncRoot
                If Not ItemTypes.TryGetValue(key, itemType) Then
                    itemType = New ItemType(Guid.NewGuid(), label, category)
                    ItemTypes.Add(key, itemType)
                End If
            End SyncLock

            Return itemType
        End Function

        Private Shared Function GetPostPrefixes(resultLabel As LabelResource) As LabelPostPrefixes
            Return New LabelPostPrefixes(resultLabel.Identifier & "_") With {
                .NormalPrefix = resultLabel.Label & " ",
                .ShortPrefix = resultLabel.LabelShort & " ",
                .LongPrefix = resultLabel.LabelLong & " ",
                .DescriptionPrefix = resultLabel.Description & " ",
                .NormalPostfix = String.Empty,
                .ShortPostfix = String.Empty,
                .LongPostfix = String.Empty
            }
        End Function

    End Class
End Namespace
