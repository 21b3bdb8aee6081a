Namespace Obdedex.MeasurementFramework.Measurement
    ''' <summary>
    ''' State of the measuring process of a <see cref="SingleMeasurement"/>.
    ''' </summary>
    Public Enum MeasurementState
        ''' <summary>
        ''' The measurement has not started yet; the state of every new measurement.
        ''' </summary>
        NotStarted = 0

        ''' <summary>
        ''' The measurement is in progress.
        ''' </summary>
        Running = 1

        ''' <summary>
        ''' The measurement has ended regularly.
        ''' </summary>
        Finished = 2

        ''' <summary>
        ''' The measurement was stopped before it ended.
        ''' </summary>
        Aborted = 3
    End Enum
End Namespace
