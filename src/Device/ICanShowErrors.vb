Namespace Obdedex.MeasurementFramework.Device
    ''' <summary>
    ''' Offers a short, user-facing text of the current error.
    ''' </summary>
    Public Interface ICanShowErrors
        ''' <summary>
        ''' Short error text; the first error is kept until it is reset. Empty or Nothing when there
        ''' is no error.
        ''' </summary>
        ReadOnly Property ErrorText As String
    End Interface
End Namespace
