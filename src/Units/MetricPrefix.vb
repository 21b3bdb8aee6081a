Namespace Obdedex.MeasurementFramework.Units

    ''' <summary>
    ''' The prefixes of the metric system. Each value is the power of ten the prefix stands for,
    ''' so the factor is 10 ^ value. The names are the keys of the MetricPrefix and
    ''' MetricPrefixSymbol resources.
    ''' </summary>
    Public Enum MetricPrefix As Integer
        Yocto = -24
        Zepto = -21
        Atto = -18
        Femto = -15
        Pico = -12
        Nano = -9
        Micro = -6
        Milli = -3
        Centi = -2
        Deci = -1
        None = 0
        Deka = 1
        Hekto = 2
        Kilo = 3
        Mega = 6
        Giga = 9
        Tera = 12
        Peta = 15
        Exa = 18
        Zetta = 21
        Yotta = 24
    End Enum

End Namespace
