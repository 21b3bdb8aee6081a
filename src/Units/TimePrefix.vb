Namespace Obdedex.MeasurementFramework.Units

    ''' <summary>
    ''' The prefixes of time units. A value of zero or below is a power of ten (like the metric
    ''' prefixes). A value above zero is the factor in seconds, and its symbol replaces the unit
    ''' symbol (e.g. min). PlankUnits replaces the unit symbol too. The names are the keys of the
    ''' TimePrefix and TimePrefixSymbol resources.
    ''' </summary>
    Public Enum TimePrefix As Integer
        None = 0
        Deci = -1
        Centi = -2
        Milli = -3
        Micro = -6
        Nano = -9
        Pico = -12
        Femto = -15
        Atto = -18
        Zepto = -21
        Yocto = -24
        ''' <summary>
        ''' The Planck time, about 5.39e-44 s.
        ''' </summary>
        PlankUnits = -44
        Minute = 60
        Hour = 3600
        Day = 86400
        Week = 604800
        ''' <summary>
        ''' The Julian year of 365.25 days (symbol a_j).
        ''' </summary>
        Year = 31557600
        ''' <summary>
        ''' The year of 365 days (symbol a).
        ''' </summary>
        SIYear = 31536000
    End Enum

End Namespace
