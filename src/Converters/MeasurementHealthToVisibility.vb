' Maps a numeric health value to a WPF Visibility for one-way bindings. Only a value that converts
' to the integer 2 shows the element. Everything else collapses it, including Nothing, non-numeric
' input and a failed conversion.
Imports System.Diagnostics.CodeAnalysis
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data
Imports Obdedex.MeasurementFramework.Measurement

Namespace Obdedex.MeasurementFramework.Converters

    ''' <summary>
    ''' Converts a MeasurementHealthObjectDefinition instance to a Visibility object
    ''' </summary>
    <ValueConversion(GetType(MeasurementHealth), GetType(Visibility))>
    Public Class MeasurementHealthToVisibility
        Implements IValueConverter

        <SuppressMessage("Microsoft.Design", "CA1031:DoNotCatchGeneralExceptionTypes")>
        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            Try
                If value IsNot Nothing AndAlso IsNumeric(value) Then
                    ' CInt rounds before the comparison, so 2.4 or the string "2" yields Visible,
                    ' while 2.6 rounds to 3 and collapses.
                    Return If(CInt(value) = 2, Visibility.Visible, Visibility.Collapsed)
                End If
            Catch ex As Exception
            End Try
            Return Visibility.Collapsed
        End Function

        ''' <summary>
        ''' One-way only: a binding that tries to write back through this converter throws.
        ''' </summary>
        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Throw New NotImplementedException()
        End Function
    End Class

End Namespace
