Imports System

Namespace Obdedex.MeasurementFramework.Measurement

''' <summary>
''' Container for data of the <see cref="SingleMeasurement.MeasurementStateChanged"/> event.
''' </summary>
Public Class MeasurementStateChangedEventArgs
    Inherits EventArgs

    ''' <summary>
    ''' Set only by the constructor, so an asynchronous handler sees the state the event was raised
    ''' for, even if the state has changed again since.
    ''' </summary>
    Private _newState As MeasurementState
    ''' <summary>
    ''' The new state of the <see cref="SingleMeasurement"/> after the change.
    ''' </summary>
    Public ReadOnly Property NewState() As MeasurementState
        Get
            Return _newState
        End Get
    End Property

    ''' <summary>
    ''' Standard constructor of <see cref="MeasurementStateChangedEventArgs"/>.
    ''' </summary>
    Public Sub New(ByVal newState As MeasurementState)
        _newState = newState
    End Sub
End Class
End Namespace
