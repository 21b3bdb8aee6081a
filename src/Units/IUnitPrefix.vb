Namespace Obdedex.MeasurementFramework.Units

    ''' <summary>
    ''' A prefix of a unit, seen through its enum value and the factor it stands for.
    ''' </summary>
    Public Interface IUnitPrefix

        ''' <summary>
        ''' The enum value of the prefix (e.g. MetricPrefix.Kilo).
        ''' </summary>
        ReadOnly Property Prefix As [Enum]

        ''' <summary>
        ''' The factor of one unit with this prefix (e.g. 1000 for kilo).
        ''' </summary>
        ReadOnly Property Factor As Double

    End Interface

End Namespace
