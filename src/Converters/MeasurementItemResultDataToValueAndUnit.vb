' Multi-value converter that joins the formatted value and unit of the MeasurementItem in the
' first bound value, using the format StandardFormatFactory picks for it. Remaining bound values
' are not read. Empty input, a non-item first value, a missing format or a format without string
' representation all give an empty string.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data
Imports Obdedex.MeasurementFramework.Formats
Imports Obdedex.MeasurementFramework.Measurement


Namespace Obdedex.MeasurementFramework.Converters
    ''' <summary>
    ''' Converts the <see cref="MeasurementItem">MeasurementItem</see> to the value and its unit by using the specified <see cref="Format">Format</see>.
    ''' </summary>
    ''' <remarks>To use the converter in an xaml file you need to reference this assembly in this way:<pre>xmlns:converters="clr-namespace:Obdedex.MeasurementFramework.Converters;assembly=Obdedex.MeasurementFramework"</pre></remarks>
    Public Class MeasurementItemResultDataToValueAndUnit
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
                        ' Both parts come from one formatted result built with the thread's
                        ' current culture, and the binding's culture argument is ignored.
                        Dim formattedMeasurementItemForStringRepresentation = format.FormatToStringRepresentation(measurementItem, System.Threading.Thread.CurrentThread.CurrentCulture)
                        Dim value As String = formattedMeasurementItemForStringRepresentation.Value
                        Dim unit As String = formattedMeasurementItemForStringRepresentation.Unit
                        formattedMeasurementItemForStringRepresentation.Dispose()
                        ' The space is always inserted, so a value of "12.5" with an empty unit
                        ' yields "12.5 " with a trailing space.
                        Return value & " " & unit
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
