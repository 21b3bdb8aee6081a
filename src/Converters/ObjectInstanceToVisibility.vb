Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

Namespace Obdedex.MeasurementFramework.Converters
    ''' <summary>
    ''' Converter for visibility depending on the existence of an object.
    ''' </summary>
    <ValueConversion(GetType(Object), GetType(Visibility))>
    Public Class ObjectInstanceToVisibility
        Implements IValueConverter

        ''' <summary>
        ''' Convert Object to visibility
        ''' True if object exists
        ''' </summary>
        ''' <param name="value">Object to convert</param>
        ''' <param name="targetType">Destination type</param>
        ''' <param name="parameter">Customer parameters</param>
        ''' <param name="culture">Culture item</param>
        ''' <returns>Result of the convertion</returns>
        Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
            ' Collapsed rather than Hidden, so a missing object also gives up its layout space.
            If value Is Nothing Then
                Return Visibility.Collapsed
            End If
            ' Any non-Nothing value shows the element, including False or zero, since only the
            ' reference is checked.
            Return Visibility.Visible
        End Function

        ''' <summary>
        ''' Convert visibility to Object
        ''' Only dummy, does nothing
        ''' </summary>
        ''' <param name="value">Obj to convert</param>
        ''' <param name="targetType">Dest type</param>
        ''' <param name="parameter">Custom parameters</param>
        ''' <param name="culture">Culture item</param>
        ''' <returns>Result of the convertion</returns>
        Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            ' One-way converter: a TwoWay binding throws here as soon as the target pushes a value
            ' back.
            Throw New NotImplementedException()
        End Function
    End Class
End Namespace
