Imports Obdedex.MeasurementFramework.Types
Imports Obdedex.MeasurementFramework.Values

Namespace Obdedex.MeasurementFramework.Measurement
    ''' <summary>
    ''' The single write path for the items, the state and the health of a measurement.
    ''' </summary>
    Public Interface IMeasurementManipulation
        ''' <summary>
        ''' Sets or adds an item with the triple of <paramref name="itemType"/>, <paramref name="sensorType"/>
        ''' and <paramref name="deviceType"/> holding <paramref name="value"/>.
        ''' </summary>
        Sub SetOrAddMeasurementItem(itemType As ItemType, sensorType As SensorType, deviceType As DeviceType, value As ValueBase)

        ''' <summary>
        ''' Adds <paramref name="measurementItem"/> or replaces the item with the same triple.
        ''' </summary>
        Sub SetOrAddMeasurementItem(measurementItem As MeasurementItem)

        ''' <summary>
        ''' Sets the state of the measurement.
        ''' </summary>
        Sub SetState(state As MeasurementState)

        ''' <summary>
        ''' Sets the health of the measurement.
        ''' </summary>
        Sub SetHealth(health As MeasurementHealth)
    End Interface
End Namespace
