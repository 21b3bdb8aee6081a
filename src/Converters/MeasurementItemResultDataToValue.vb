' Multi-value converter that formats the MeasurementItem in the first bound value, using the
' format StandardFormatFactory picks for it, and returns only the value text. Other bound values
' are never read, though any of them changing reruns Convert within the MultiBinding. Empty input,
' a non-item first value, a missing format or a format without string representation all give an
' empty string.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data
Imports Obdedex.MeasurementFramework.Formats
Imports Obdedex.MeasurementFramework.Measurement


Namespace Obdedex.MeasurementFramework.Converters
    ''' <summary>
    ''' Converts the <see cref="MeasurementItem">MeasurementItem</see> to its value by using the specified <see cref="Format">Format</see>.
    ''' </summary>
    ''' <remarks>To use the converter in an xaml file you need to reference this assembly in this way:<pre>xmlns:converters="clr-namespace:Obdedex.MeasurementFramework.Converters;assembly=Obdedex.MeasurementFramework"</pre></remarks>
    Public Class MeasurementItemResultDataToValue
        Implements IMultiValueConverter

        Public Function Convert(values As Object(), targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IMultiValueConverter.Convert

            If values Is Nothing OrElse values.Count() = 0 Then
                Return ""
            End If

            Dim measurementItem = TryCast(values(0), Global.Obdedex.MeasurementFramework.Measurement.MeasurementItem)

            If measurementItem IsNot Nothing Then
                Dim format As Format = StandardFormatFactory.StandardFormats(measurementItem)
                If format IsNot Nothing Then
                    If format.SupportsStringRepresentation Then
                        ' Unlike the unit converter, the value is formatted with the thread's
                        ' current culture, which governs number formatting such as decimal
                        ' separators. The binding's culture argument is ignored.
                        Dim formattedMeasurementItemForStringRepresentation = format.FormatToStringRepresentation(measurementItem, System.Threading.Thread.CurrentThread.CurrentCulture)
                        Dim value As String = formattedMeasurementItemForStringRepresentation.Value
                        ' Disposed after the value string has been copied out.
                        formattedMeasurementItemForStringRepresentation.Dispose()
                        Return value
                    End If
                End If
            End If

            Return ""

        End Function

        Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
            Throw New NotSupportedException("ConvertBack is not supported.")
        End Function

    End Class
End Namespace
