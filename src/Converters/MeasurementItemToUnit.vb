Imports System.Diagnostics.CodeAnalysis
Imports System.Globalization
Imports System.Threading
Imports System.Windows
Imports System.Windows.Data
Imports Obdedex.MeasurementFramework.Formats
Imports Obdedex.MeasurementFramework.Measurement


Namespace Obdedex.MeasurementFramework.Converters

    ''' <summary>
    ''' Converts the <see cref="MeasurementItem">MeasurementItem</see> by using the specified <see cref="Format">Format</see> 
    ''' to an unit representation used by a conversion from measurement data to a visualization element. To use the converter for a multivalue data binding in an xaml file you need to reference this assembly in this way:<pre>xmlns:converters="clr-namespace:Obdedex.MeasurementFramework.Converters;assembly=Obdedex.MeasurementFramework"</pre>It returns <code>String.Empty</code> in the following cases:
    ''' <list type="bullet">
    ''' <item>The format is unknown. You have to add new formats to the dictionary declared in the CategoryLinkingDictionary class.</item>
    ''' <item>The format does not support any string representation.</item>
    ''' <item>The MeasurementItem, or the format is null or nothing.</item>
    ''' </list>
    ''' If the converter throws an exception it returns "error".
    ''' </summary>
    <ValueConversion(GetType(MeasurementItem), GetType(String))>
    Public Class MeasurementItemToUnit
        Implements IValueConverter

        <SuppressMessage("Microsoft.Design", "CA1031:DoNotCatchGeneralExceptionTypes")>
        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            ' This path can return three kinds of result: the unit, an empty string for null or
            ' non-item input or for a format without string representation, and "error" when
            ' anything throws.
            Try
                If value IsNot Nothing Then
                    Dim measurementItem = TryCast(value, MeasurementItem)
                    If measurementItem IsNot Nothing Then
                        Dim format As Format = StandardFormatFactory.StandardFormats(measurementItem)
                        If format.SupportsStringRepresentation Then
                            ' The unit is localized with the thread's UI culture. The culture
                            ' argument of the binding is not used.
                            Dim formattedMeasurementItemForStringRepresentation = format.FormatToStringRepresentation(measurementItem, System.Threading.Thread.CurrentThread.CurrentUICulture)
                            Dim unit As String = formattedMeasurementItemForStringRepresentation.Unit
                            ' The unit is read before Dispose, so the returned string does not
                            ' depend on the released object.
                            formattedMeasurementItemForStringRepresentation.Dispose()
                            Return unit
                        End If
                    End If
                End If

                Return ""
            Catch ex As Exception
                ' Every exception from the lookup, the format or the string representation ends
                ' here. The screen shows the literal "error" instead of a failed binding.
                Return "error"
            End Try
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Throw New NotImplementedException()
        End Function
    End Class
End Namespace
