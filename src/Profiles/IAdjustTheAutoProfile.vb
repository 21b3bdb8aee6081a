Imports Obdedex.MeasurementFramework.Measurement
Imports Obdedex.MeasurementFramework.Types

Namespace Obdedex.MeasurementFramework.Profiles
    ''' <summary>
    ''' Keeps an automatic profile matching the sensors and the characteristic of the measurements.
    ''' </summary>
    Public Interface IAdjustTheAutoProfile
        ''' <summary>
        ''' The adjusted profile.
        ''' </summary>
        ReadOnly Property Profile As ViewingProfile

        ''' <summary>
        ''' Adjusts the profile to the sensors; the characteristic is taken from the measurements.
        ''' </summary>
        Sub AdjustProfileToSensors(sensors As IEnumerable(Of SensorType), measurements As IEnumerable(Of SingleMeasurement))

        ''' <summary>
        ''' Adjusts the profile to the sensors and the given characteristic.
        ''' </summary>
        Sub AdjustProfileToSensors(sensors As IEnumerable(Of SensorType), mode As MeasurementCharacteristic)

        ''' <summary>
        ''' Adjusts the profile to the measurement, looking only at the given sensors.
        ''' </summary>
        Sub AdjustProfileToMeasurement(measurement As SingleMeasurement, sensors As IEnumerable(Of SensorType))

        ''' <summary>
        ''' Adjusts the profile to the measurement and all of its sensors.
        ''' </summary>
        Sub AdjustProfileToMeasurement(measurement As SingleMeasurement)

        ''' <summary>
        ''' Types whose items are left out of the profile.
        ''' </summary>
        ReadOnly Property DoNotIncludeTypes As IList(Of AbstractType)

        ''' <summary>
        ''' Item types replaced by a preferred item type.
        ''' </summary>
        ReadOnly Property PreferredItemTypes As Dictionary(Of ItemType, ItemType)
    End Interface
End Namespace
