Imports System.Collections.ObjectModel
Imports Obdedex.MeasurementFramework.Types

Namespace Obdedex.MeasurementFramework.Measurement
    ''' <summary>
    ''' Configuration of a virtual measurement: which items are copied, which item types hold the
    ''' duration and the flags, and which algorithms are run, in order.
    ''' </summary>
    Public Interface IParametrizeAVirtualMeasurement

        ''' <summary>
        ''' The item type of the measurement duration; an extracted measurement gets its duration
        ''' and extraction times only if the original has an item of this type.
        ''' </summary>
        ReadOnly Property DurationItemType As ItemType

        ''' <summary>
        ''' The item types copied from the original into an extracted measurement.
        ''' </summary>
        ReadOnly Property ItemTypesToCopy As ReadOnlyCollection(Of ItemType)

        ''' <summary>
        ''' The algorithms with their result item types and input factories, in the order they run.
        ''' </summary>
        ReadOnly Property ParametrizedAlgorithms As ReadOnlyCollection(Of Algorithms.Management.MeasurementItemFromAlgorithmFactory)

        ''' <summary>
        ''' The item type of the flag telling that combo mode is enabled.
        ''' </summary>
        ReadOnly Property IsComboModeEnabledItemType As ItemType

        ''' <summary>
        ''' The item type of the flag telling that the measurement is an extended one.
        ''' </summary>
        ReadOnly Property IsExtendedMeasurementItemType As ItemType

        ''' <summary>
        ''' The item type of the interval before the main signal.
        ''' </summary>
        ReadOnly Property PreMainSignalIntervalItemType As ItemType

    End Interface
End Namespace
