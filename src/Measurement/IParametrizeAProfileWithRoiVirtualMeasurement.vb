Imports System.Collections.ObjectModel
Imports Obdedex.MeasurementFramework.Types

Namespace Obdedex.MeasurementFramework.Measurement
    ''' <summary>
    ''' Configuration of the ROI sub-measurements of a profile measurement: the item types of the
    ''' ROI flag, of the start, end and duration of ROI 1 to 3, and the result item types mapped
    ''' into each ROI.
    ''' </summary>
    Public Interface IParametrizeAProfileWithRoiVirtualMeasurement
        Inherits IParametrizeAVirtualMeasurement

        ''' <summary>
        ''' The item type of the flag telling that the profile has ROIs.
        ''' </summary>
        ReadOnly Property HasProfileRoiItemType As ItemType

        ''' <summary>
        ''' Item types of the original copied into ROI 1, each under its destination type.
        ''' </summary>
        ReadOnly Property Roi1ItemTypesToMap As ReadOnlyCollection(Of (SourceType As ItemType, DestinationType As ItemType))

        ''' <summary>
        ''' Item types of the original copied into ROI 2, each under its destination type.
        ''' </summary>
        ReadOnly Property Roi2ItemTypesToMap As ReadOnlyCollection(Of (SourceType As ItemType, DestinationType As ItemType))

        ''' <summary>
        ''' Item types of the original copied into ROI 3, each under its destination type.
        ''' </summary>
        ReadOnly Property Roi3ItemTypesToMap As ReadOnlyCollection(Of (SourceType As ItemType, DestinationType As ItemType))

        ReadOnly Property StartTimeRoi1ItemType As ItemType

        ReadOnly Property StartTimeRoi2ItemType As ItemType

        ReadOnly Property StartTimeRoi3ItemType As ItemType

        ReadOnly Property EndTimeRoi1ItemType As ItemType

        ReadOnly Property EndTimeRoi2ItemType As ItemType

        ReadOnly Property EndTimeRoi3ItemType As ItemType

        ReadOnly Property DurationRoi1ItemType As ItemType

        ReadOnly Property DurationRoi2ItemType As ItemType

        ReadOnly Property DurationRoi3ItemType As ItemType

        ReadOnly Property PulseCountRoi1ItemType As ItemType

        ReadOnly Property PulseCountRoi2ItemType As ItemType

        ReadOnly Property PulseCountRoi3ItemType As ItemType

    End Interface
End Namespace
