Namespace Obdedex.MeasurementFramework.Units

    ''' <summary>
    ''' The only value of the empty prefix: no prefix, factor 1.
    ''' </summary>
    Public Enum EmptyPrefixEnum As Integer
        None = 0
    End Enum

End Namespace
