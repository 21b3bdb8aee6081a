Imports System.Globalization
Imports System.Threading
Imports System.Windows
Imports System.Windows.Data
Imports Obdedex.MeasurementFramework.Formats
Imports Obdedex.MeasurementFramework.Measurement

Namespace Obdedex.MeasurementFramework.Converters

    ''' <summary>
    ''' Converts the <see cref="MeasurementItem">MeasurementItem</see> by using the specified <see cref="Format">Format</see> 
    ''' to an value representation used by a conversion from measurement data to a visualization element. To use the converter for an xaml file you need to reference this assembly in this way:<pre>xmlns:converters="clr-namespace:Obdedex.MeasurementFramework.Converters;assembly=Obdedex.MeasurementFramework"</pre>It returns <code>String.Empty</code> in the following cases:
    ''' <list type="bullet">
    ''' <item>The MeasurementItem is null or nothing.</item>
    ''' <item>The format does not support any string representation.</item>
    ''' </list>
    ''' </summary>
    <ValueConversion(GetType(MeasurementItem), GetType(String))>
    Public Class MeasurementItemToValue
        Implements IValueConverter

        ''' <summary>
        ''' Returns the formatted value from the standard format. The result is an empty string for
        ''' null or non-item input, or when the format has no string representation. Exceptions are
        ''' not caught here and reach the binding.
        ''' </summary>
        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert

            If value IsNot Nothing Then
                Dim measurementItem = TryCast(value, MeasurementItem)
                If measurementItem IsNot Nothing Then
                    Dim format As Format = StandardFormatFactory.StandardFormats(measurementItem)
                    If format.SupportsStringRepresentation Then
                        ' Number formatting follows the thread's CurrentCulture. The culture
                        ' argument of the binding is not used.
                        Dim formattedMeasurementItemForStringRepresentation = format.FormatToStringRepresentation(measurementItem, System.Threading.Thread.CurrentThread.CurrentCulture)
                        Dim formattedValue = formattedMeasurementItemForStringRepresentation.Value
                        ' The value is read before Dispose, so the returned string outlives the
                        ' formatted object.
                        formattedMeasurementItemForStringRepresentation.Dispose()
                        Return formattedValue
                    End If
                End If
            End If

            Return ""
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Throw New NotImplementedException()
        End Function
    End Class
End Namespace
