Namespace Obdedex.MeasurementFramework.Measurement
    ''' <summary>
    ''' Kind of a measurement as found by <see cref="MeasurementCharacteristicEvaluator"/>; Rad is
    ''' the default.
    ''' </summary>
    Public Enum MeasurementCharacteristic
        ''' <summary>
        ''' Radiography; the result when neither Fluoro nor Mammo applies.
        ''' </summary>
        Rad = 0

        ''' <summary>
        ''' Fluoroscopy.
        ''' </summary>
        Fluoro = 1

        ''' <summary>
        ''' Mammography.
        ''' </summary>
        Mammo = 2
    End Enum
End Namespace
