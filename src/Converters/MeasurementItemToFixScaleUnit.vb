' Renders the unit of a MeasurementItem using the format chosen by ExportFormatFactory rather than
' the standard factory, in the thread's current UI culture. Nothing, a non-item value or a format
' without string representation gives String.Empty. Any exception inside the conversion gives the
' literal text "error", so a failure shows in the bound text instead of reaching the binding
' engine.
Imports System.Diagnostics.CodeAnalysis
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data
Imports Obdedex.MeasurementFramework.Formats
Imports Obdedex.MeasurementFramework.Measurement

Namespace Obdedex.MeasurementFramework.Converters

    ''' <summary>
    ''' Converts a MeasurementItem instance to a string according to the FixScaleFormat. If the measurement item supports the format the string representation is the unit. Otherwise it returns the empty string.
    ''' </summary>
    <ValueConversion(GetType(MeasurementItem), GetType(String))>
    Public Class MeasurementItemToFixScaleUnit
        Implements IValueConverter

        <SuppressMessage("Microsoft.Design", "CA1031:DoNotCatchGeneralExceptionTypes")>
        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            Try

                If value IsNot Nothing Then
                    Dim measurementItem = TryCast(value, MeasurementItem)
                    If measurementItem IsNot Nothing Then
                        Dim format As Format = ExportFormatFactory.StandardFormats(measurementItem)
                        ' A format of Nothing makes this line throw, and the Catch below turns
                        ' that into "error".
                        If format.SupportsStringRepresentation Then
                            Dim formattedMeasurementItemForStringRepresentation = format.FormatToStringRepresentation(measurementItem, System.Threading.Thread.CurrentThread.CurrentUICulture)
                            Dim unit As String = formattedMeasurementItemForStringRepresentation.Unit
                            ' Disposed once the unit string has been read.
                            formattedMeasurementItemForStringRepresentation.Dispose()
                            Return unit
                        End If
                    End If
                End If

                Return String.Empty
            Catch ex As Exception
                Return "error"
            End Try
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Throw New NotSupportedException()
        End Function
    End Class
End Namespace
