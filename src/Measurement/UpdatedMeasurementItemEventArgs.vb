Imports System

Namespace Obdedex.MeasurementFramework.Measurement
''' <summary>
''' EventArgs of the UpdatedMeasurementItem. Holds the updated MeasurementItem
''' </summary>
Public Class UpdatedMeasurementItemEventArgs
    Inherits EventArgs

    ''' <summary>
    ''' Holds the item reference given to the constructor. There is no null check, so
    ''' MeasurementItem can be Nothing.
    ''' </summary>
    Private _measurementItem As MeasurementItem

    ''' <summary>
    ''' Gets the Updated <see cref="MeasurementItem"/>
    ''' </summary>
    Public ReadOnly Property MeasurementItem() As MeasurementItem
        Get
            Return _measurementItem
        End Get
    End Property

    ''' <summary>
    ''' Initializes a new instance of the <see cref="UpdatedMeasurementItemEventArgs"/> class.
    ''' </summary>
    ''' <param name="measurementItem">Updated <see cref="MeasurementItem"/></param>
    Public Sub New(ByVal measurementItem As MeasurementItem)
        _measurementItem = measurementItem
    End Sub
End Class
End Namespace
