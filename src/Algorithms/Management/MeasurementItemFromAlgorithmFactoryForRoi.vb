' Builds measurement items like its base class, but gives each result an item type derived from
' the item type of its source wave. RoiValuesCalculator.ItemTypeCacher combines the source item
' type with the configured result label, and takes the category from the source item type's Id and
' LabelResource. FromAlgorithmFactory turns an existing factory into this variant by reusing its
' algorithm, result item type and input factory.
Imports Obdedex.MeasurementFramework.Types
Imports Obdedex.MeasurementFramework.Measurement

Namespace Obdedex.MeasurementFramework.Algorithms.Management
Public Class MeasurementItemFromAlgorithmFactoryForRoi : Inherits MeasurementItemFromAlgorithmFactory

    Public Sub New(algorithm As IAlgorithmBase, resultItemType As ItemType, inputFactory As IMakeInputs)
        MyBase.New(algorithm, resultItemType, inputFactory)
    End Sub

    Public Shared Function GetIdCategoryForWave(itemType As ItemType) As ItemTypeCategory
        ' The category reuses the source item type's Id and LabelResource, so results from the
        ' same source wave share one category.
        Return New ItemTypeCategory(itemType.Id, itemType.LabelResource)
    End Function

    Protected Overrides Function GetResultIdentifierTriple(resultItemType As ItemType, resultSensorAndDevice As ResultSensorAndDevice) As MeasurementItemIdentifierTriple
        ' GetOrCreateItemType is given the combined label and the source wave's category. The
        ' configured result item type only provides its label here, and the new item type then
        ' goes to the base method with the same sensor and device.
        Dim itemForResult = Formats.Rendering.ROI.RoiValuesCalculator.ItemTypeCacher.GetOrCreateItemType(
            Formats.Rendering.ROI.RoiValuesCalculator.ItemTypeCacher.GetLabel(resultSensorAndDevice.SourceItemType, resultItemType.LabelResource),
            GetIdCategoryForWave(resultSensorAndDevice.SourceItemType))
        Return MyBase.GetResultIdentifierTriple(itemForResult, resultSensorAndDevice)
    End Function

    Public Shared Function FromAlgorithmFactory(factory As MeasurementItemFromAlgorithmFactory) As MeasurementItemFromAlgorithmFactoryForRoi
        ' The new factory refers to the same algorithm and input factory objects as the original;
        ' nothing is copied.
        Return New MeasurementItemFromAlgorithmFactoryForRoi(factory.Algorithm, factory.ResultItemType, factory.InputFactory)
    End Function

End Class
End Namespace
