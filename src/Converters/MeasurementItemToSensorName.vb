' Shows the full label of the sensor type in a MeasurementItem's identifier triple. It returns an
' empty string when the bound value is Nothing or not a MeasurementItem.
Imports System.Globalization
Imports System.Windows.Data
Imports Obdedex.MeasurementFramework.Measurement

Namespace Obdedex.MeasurementFramework.Converters

    ''' <summary>
    ''' ItemValueObject converter which returns the name of the item.
    ''' </summary>
    <ValueConversion(GetType(MeasurementItem), GetType(String))>
    Public Class MeasurementItemToSensorName
        Implements IValueConverter

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            If value IsNot Nothing Then
                Dim measurementItem As MeasurementItem = TryCast(value, MeasurementItem)
                If measurementItem IsNot Nothing Then
                    ' The long Label is read here, in contrast to LabelShort. Any Nothing along
                    ' this chain throws to the binding because no exception is caught.
                    Return measurementItem.IdentifierTriple.SensorType.LabelResource.Label
                End If
            End If

            Return ""
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Throw New NotImplementedException()
        End Function

    End Class
End Namespace
