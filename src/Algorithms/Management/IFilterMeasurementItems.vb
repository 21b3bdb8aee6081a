Imports System.Collections.ObjectModel
Imports Obdedex.MeasurementFramework.Measurement

Namespace Obdedex.MeasurementFramework.Algorithms.Management
''' <summary>
''' Selects the measurement items an input factory uses.
''' </summary>
Public Interface IFilterMeasurementItems

    ''' <summary>
    ''' Returns the items that pass the filter, in input order.
    ''' </summary>
    Function Filter(items As IEnumerable(Of MeasurementItem)) As ReadOnlyCollection(Of MeasurementItem)

    ''' <summary>
    ''' Returns the cut waves that pass the filter; filters that need more than the waves read
    ''' the items of the complete measurement.
    ''' </summary>
    Function Filter(cuttedWaves As IEnumerable(Of MeasurementItem), completeMeasurement As IEnumerable(Of MeasurementItem)) As ReadOnlyCollection(Of MeasurementItem)

End Interface
End Namespace
