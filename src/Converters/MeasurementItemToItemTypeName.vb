' Shows the label text of a MeasurementItem's item type, read through its identifier triple. It
' returns String.Empty for Nothing or any other kind of object.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data
Imports Obdedex.MeasurementFramework.Measurement

Namespace Obdedex.MeasurementFramework.Converters

    ''' <summary>
    ''' Converts a MeasurementItem instance to a string according to its ItemType. See <see cref="Types.ItemType">Types.ItemType</see>.
    ''' </summary>
    <ValueConversion(GetType(MeasurementItem), GetType(String))>
    Public Class MeasurementItemToItemTypeName
        Implements IValueConverter

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            If value IsNot Nothing Then
                Dim measurementItem = TryCast(value, MeasurementItem)
                If measurementItem IsNot Nothing Then
                    ' No culture is passed, so the text is whatever LabelResource.Label yields on
                    ' its own. A Nothing identifier triple, item type or label resource throws to
                    ' the binding, since nothing here is caught.
                    Return measurementItem.IdentifierTriple.ItemType.LabelResource.Label
                End If
            End If

            Return String.Empty
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Throw New NotImplementedException()
        End Function
    End Class
End Namespace
