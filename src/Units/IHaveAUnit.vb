Namespace Obdedex.MeasurementFramework.Units

    ''' <summary>
    ''' Something that carries a unit, such as a value with a unit.
    ''' </summary>
    Public Interface IHaveAUnit

        ''' <summary>
        ''' The unit of the value.
        ''' </summary>
        ReadOnly Property Unit As AtomUnit

    End Interface

End Namespace
