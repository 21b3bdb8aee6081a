' Renders the value text of a MeasurementItem with the format ExportFormatFactory chooses. It
' falls back to String.Empty for Nothing, a non-item value or a format without string
' representation. Unlike its unit counterpart, it honours the binding's culture and has no
' exception handling, so a failure in the factory or the format propagates to the caller.
Imports System.Globalization
Imports System.Threading
Imports System.Windows
Imports System.Windows.Data
Imports Obdedex.MeasurementFramework.Formats
Imports Obdedex.MeasurementFramework.Measurement

Namespace Obdedex.MeasurementFramework.Converters

    ''' <summary>
    ''' Converts a MeasurementItem instance to a string according to the FixScaleFormat. If the measurement item supports the format the string representation is the value. Otherwise it returns the empty string.
    ''' </summary>
    <ValueConversion(GetType(MeasurementItem), GetType(String))>
    Public Class MeasurementItemToFixScaleValue
        Implements IValueConverter

        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            If value IsNot Nothing Then
                Dim measurementItem = TryCast(value, MeasurementItem)
                If measurementItem IsNot Nothing Then
                    Dim format As Format = ExportFormatFactory.StandardFormats(measurementItem)
                    ' The binding normally supplies a culture. When the method is called directly
                    ' with Nothing, the thread's current culture is used so formatting still has
                    ' one.
                    If culture Is Nothing Then
                        culture = Thread.CurrentThread.CurrentCulture
                    End If
                    If format.SupportsStringRepresentation Then
                        Dim formattedMeasurementItemForStringRepresentation = format.FormatToStringRepresentation(measurementItem, culture)
                        Dim formattedValue = formattedMeasurementItemForStringRepresentation.Value
                        ' Disposed after the value string has been read.
                        formattedMeasurementItemForStringRepresentation.Dispose()
                        Return formattedValue
                    End If
                End If
            End If

            Return String.Empty
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Throw New NotImplementedException()
        End Function
    End Class
End Namespace
