Imports System

Namespace Obdedex.MeasurementFramework.Measurement
''' <summary>
''' EventArgs of the UpdatedMeasurementItemValue.
''' Holds the updated Measurementresult value of a measurementitem.
''' </summary>
Public Class UpdatedMeasurementItemValueEventArgs
    Inherits UpdatedMeasurementItemEventArgs
    ''' <summary>
    ''' Initializes a new instance of the <see cref="UpdatedMeasurementItemValueEventArgs"/> class.
    ''' </summary>
    ''' <param name="measurementItem">Measurementitem, which contains the updated value</param>
    Public Sub New(ByVal measurementItem As MeasurementItem)
        ' Adds nothing to the base. Only the distinct type separates a value update from an item
        ' update.
        MyBase.New(measurementItem)


    End Sub

End Class
End Namespace
