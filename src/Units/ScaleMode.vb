Namespace Obdedex.MeasurementFramework.Units

    ''' <summary>
    ''' How the prefix of a shown value is chosen.
    ''' </summary>
    Public Enum ScaleMode As Integer
        ''' <summary>
        ''' The prefix is chosen to suit the value.
        ''' </summary>
        Auto = 0
        ''' <summary>
        ''' The fixed prefix of the format is used.
        ''' </summary>
        Fix = 1
    End Enum

End Namespace
