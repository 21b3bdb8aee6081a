Imports System.Diagnostics.CodeAnalysis
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data
Imports Obdedex.MeasurementFramework.Formats
Imports Obdedex.MeasurementFramework.Measurement


Namespace Obdedex.MeasurementFramework.Converters

    ''' <summary>
    ''' Converts the <see cref="MeasurementItem">MeasurementItem</see> by using the specified <see cref="Format">Format</see> 
    ''' to an value representation used by a conversion from measurement data to a visualization element. To use the converter for an xaml file you need to reference this assembly in this way: <pre>xmlns:converters="clr-namespace:Obdedex.MeasurementFramework.Converters;assembly=Obdedex.MeasurementFramework"</pre>It returns <code>String.Empty</code> in the following cases:
    ''' <list type="bullet">
    ''' <item>The MeasurementItem, or the format is null or nothing.</item>
    ''' <item>The format does not support any string representation.</item>
    ''' <item>The converter throws an exception.</item>
    ''' </list>
    ''' </summary>
    <ValueConversion(GetType(MeasurementItem), GetType(String))>
    Public Class MeasurementItemToValueAndUnit
        Implements IValueConverter

        <SuppressMessage("Microsoft.Design", "CA1031:DoNotCatchGeneralExceptionTypes")>
        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            Try
                If value IsNot Nothing Then
                    Dim measurementItem = TryCast(value, MeasurementItem)
                    If measurementItem IsNot Nothing Then
                        Dim format As Format = StandardFormatFactory.StandardFormats(measurementItem)
                        ' Both parts start empty, so a format without string representation yields
                        ' "" rather than Nothing.
                        Dim val As String = ""
                        Dim unit As String = ""
                        If format.SupportsStringRepresentation Then
                            ' This converter formats with the culture passed in by the binding,
                            ' not the thread culture.
                            Dim formattedMeasurementItemForStringRepresentation = format.FormatToStringRepresentation(measurementItem, culture)
                            val = formattedMeasurementItemForStringRepresentation.Value
                            unit = formattedMeasurementItemForStringRepresentation.Unit
                            formattedMeasurementItemForStringRepresentation.Dispose()
                        End If
                        ' The separator is added only when a unit exists. For example, "12.5" with
                        ' "mm" gives "12.5 mm", and "12.5" with no unit gives "12.5" with no
                        ' trailing space.
                        If String.IsNullOrEmpty(unit) Then
                            Return val
                        Else
                            Return val + " " + unit
                        End If
                    End If
                End If
                Return ""
            Catch ex As Exception
                ' Exceptions give an empty string here, not "error" as in MeasurementItemToUnit.
                ' MeasurementToValueAndUnit relies on this when it delegates to this converter.
                Return ""
            End Try
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            ' One-way converter: the edited text cannot be turned back into a measurement item.
            Throw New NotSupportedException()
        End Function
    End Class
End Namespace
