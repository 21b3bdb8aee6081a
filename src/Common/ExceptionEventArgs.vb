Namespace Obdedex.MeasurementFramework.Common

    ''' <summary>
    ''' Event arguments that carry an exception, e.g. an error of a measurement device.
    ''' </summary>
    Public Class ExceptionEventArgs
        Inherits EventArgs

        Private ReadOnly _exception As Exception

        ''' <summary>
        ''' Creates the arguments for the given exception.
        ''' </summary>
        ''' <param name="exception">The exception to report.</param>
        Public Sub New(exception As Exception)
            Me._exception = exception
        End Sub

        ''' <summary>
        ''' The reported exception.
        ''' </summary>
        Public ReadOnly Property Exception As Exception
            Get
                Return Me._exception
            End Get
        End Property

    End Class

End Namespace
