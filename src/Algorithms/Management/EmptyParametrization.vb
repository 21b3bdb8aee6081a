' Implements both parametrization interfaces with nothing configured. Every item type property
' returns StandardItemTypes.Empty, and every collection property returns a new empty read-only
' collection. The result is a parametrization with no algorithms, no item types to copy and no ROI
' mappings. It can stand in wherever one of these interfaces is needed but nothing should be
' derived.
Imports Obdedex.MeasurementFramework.Types
Imports Obdedex.MeasurementFramework.Measurement

Namespace Obdedex.MeasurementFramework.Algorithms.Management
Public Class EmptyParametrization
    Implements IParametrizeAVirtualMeasurement, IParametrizeAProfileWithRoiVirtualMeasurement

    Public ReadOnly Property DurationItemType As ItemType Implements IParametrizeAVirtualMeasurement.DurationItemType
        Get
            ' Any code that compares item types against this parametrization will only match items
            ' whose type equals StandardItemTypes.Empty.
            Return StandardItemTypes.Empty
        End Get
    End Property

    Public ReadOnly Property ItemTypesToCopy As System.Collections.ObjectModel.ReadOnlyCollection(Of ItemType) Implements IParametrizeAVirtualMeasurement.ItemTypesToCopy
        Get
            ' Each call builds a new, private empty list. The wrapper stays empty, and callers
            ' never share one collection instance.
            Return New System.Collections.ObjectModel.ReadOnlyCollection(Of ItemType)(New List(Of ItemType))
        End Get
    End Property

    Public ReadOnly Property ParametrizedAlgorithms As System.Collections.ObjectModel.ReadOnlyCollection(Of MeasurementItemFromAlgorithmFactory) Implements IParametrizeAVirtualMeasurement.ParametrizedAlgorithms
        Get
            ' With an empty algorithm list, anything that iterates ParametrizedAlgorithms does no
            ' work. MeasurementItemFromAlgorithmFactory.Empty is the per-factory counterpart when
            ' a single factory instance is needed instead.
            Return New System.Collections.ObjectModel.ReadOnlyCollection(Of MeasurementItemFromAlgorithmFactory)(New List(Of MeasurementItemFromAlgorithmFactory))
        End Get
    End Property

    ''' <summary>
    ''' This property has no access modifier, so it defaults to Public like the other members of the
    ''' class.
    ''' </summary>
    ReadOnly Property IsComboModeEnabledItemType As ItemType Implements IParametrizeAVirtualMeasurement.IsComboModeEnabledItemType
        Get
            Return StandardItemTypes.Empty
        End Get
    End Property

    ''' <summary>
    ''' This property and the ROI members below belong to
    ''' IParametrizeAProfileWithRoiVirtualMeasurement. They cover three ROIs, numbered 1 to 3, each
    ''' with start time, end time, duration and pulse count item types. All of them return
    ''' StandardItemTypes.Empty.
    ''' </summary>
    Public ReadOnly Property HasProfileRoiItemType As ItemType Implements IParametrizeAProfileWithRoiVirtualMeasurement.HasProfileRoiItemType
        Get
            Return StandardItemTypes.Empty
        End Get
    End Property

    Public ReadOnly Property IsExtendedMeasurementItemType As ItemType Implements IParametrizeAVirtualMeasurement.IsExtendedMeasurementItemType
        Get
            Return StandardItemTypes.Empty
        End Get
    End Property

    Public ReadOnly Property PreMainSignalIntervalItemType As ItemType Implements IParametrizeAVirtualMeasurement.PreMainSignalIntervalItemType
        Get
            Return StandardItemTypes.Empty
        End Get
    End Property

    Public ReadOnly Property Roi1ItemTypesToMap As System.Collections.ObjectModel.ReadOnlyCollection(Of (ItemType, ItemType)) Implements IParametrizeAProfileWithRoiVirtualMeasurement.Roi1ItemTypesToMap
        Get
            ' Array.Empty returns one shared zero-length array. The ReadOnlyCollection wrapper
            ' stops anyone from adding to it, so sharing the array is harmless. The pairs map one
            ' item type to another, so an empty collection means no mappings for ROI 1.
            Return New System.Collections.ObjectModel.ReadOnlyCollection(Of (ItemType, ItemType))(Array.Empty(Of (ItemType, ItemType))())
        End Get
    End Property

    Public ReadOnly Property Roi2ItemTypesToMap As System.Collections.ObjectModel.ReadOnlyCollection(Of (ItemType, ItemType)) Implements IParametrizeAProfileWithRoiVirtualMeasurement.Roi2ItemTypesToMap
        Get
            ' This is the same empty mapping as for ROI 1, built as a separate wrapper instance
            ' for each call.
            Return New System.Collections.ObjectModel.ReadOnlyCollection(Of (ItemType, ItemType))(Array.Empty(Of (ItemType, ItemType))())
        End Get
    End Property

    Public ReadOnly Property Roi3ItemTypesToMap As System.Collections.ObjectModel.ReadOnlyCollection(Of (ItemType, ItemType)) Implements IParametrizeAProfileWithRoiVirtualMeasurement.Roi3ItemTypesToMap
        Get
            ' This is the same empty mapping for ROI 3; each of the three ROIs gets its own
            ' property and its own wrapper.
            Return New System.Collections.ObjectModel.ReadOnlyCollection(Of (ItemType, ItemType))(Array.Empty(Of (ItemType, ItemType))())
        End Get
    End Property

    Public ReadOnly Property StartTimeRoi1ItemType As ItemType Implements IParametrizeAProfileWithRoiVirtualMeasurement.StartTimeRoi1ItemType
        Get
            Return StandardItemTypes.Empty
        End Get
    End Property

    Public ReadOnly Property StartTimeRoi2ItemType As ItemType Implements IParametrizeAProfileWithRoiVirtualMeasurement.StartTimeRoi2ItemType
        Get
            Return StandardItemTypes.Empty
        End Get
    End Property

    Public ReadOnly Property EndTimeRoi1ItemType As ItemType Implements IParametrizeAProfileWithRoiVirtualMeasurement.EndTimeRoi1ItemType
        Get
            Return StandardItemTypes.Empty
        End Get
    End Property

    Public ReadOnly Property EndTimeRoi2ItemType As ItemType Implements IParametrizeAProfileWithRoiVirtualMeasurement.EndTimeRoi2ItemType
        Get
            Return StandardItemTypes.Empty
        End Get
    End Property

    Public ReadOnly Property DurationRoi1ItemType As ItemType Implements IParametrizeAProfileWithRoiVirtualMeasurement.DurationRoi1ItemType
        Get
            Return StandardItemTypes.Empty
        End Get
    End Property

    Public ReadOnly Property DurationRoi2ItemType As ItemType Implements IParametrizeAProfileWithRoiVirtualMeasurement.DurationRoi2ItemType
        Get
            Return StandardItemTypes.Empty
        End Get
    End Property

    Public ReadOnly Property PulseCountRoi1ItemType As ItemType Implements IParametrizeAProfileWithRoiVirtualMeasurement.PulseCountRoi1ItemType
        Get
            Return StandardItemTypes.Empty
        End Get
    End Property

    Public ReadOnly Property PulseCountRoi2ItemType As ItemType Implements IParametrizeAProfileWithRoiVirtualMeasurement.PulseCountRoi2ItemType
        Get
            Return StandardItemTypes.Empty
        End Get
    End Property

    Public ReadOnly Property PulseCountRoi3ItemType As ItemType Implements IParametrizeAProfileWithRoiVirtualMeasurement.PulseCountRoi3ItemType
        Get
            Return StandardItemTypes.Empty
        End Get
    End Property

    Public ReadOnly Property DurationRoi3ItemType As ItemType Implements IParametrizeAProfileWithRoiVirtualMeasurement.DurationRoi3ItemType
        Get
            Return StandardItemTypes.Empty
        End Get
    End Property

    Public ReadOnly Property StartTimeRoi3ItemType As ItemType Implements IParametrizeAProfileWithRoiVirtualMeasurement.StartTimeRoi3ItemType
        Get
            Return StandardItemTypes.Empty
        End Get
    End Property

    Public ReadOnly Property EndTimeRoi3ItemType As ItemType Implements IParametrizeAProfileWithRoiVirtualMeasurement.EndTimeRoi3ItemType
        Get
            Return StandardItemTypes.Empty
        End Get
    End Property
End Class
End Namespace
