' Builds a WPF Thickness from four bound values in a multi-binding, read in the order left, top,
' right, bottom. Convert first gets four fallback numbers from the comma-separated converter
' parameter through GetParameters. GetValue then picks, for each side, either the bound value or
' the fallback at the same index.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

Namespace Obdedex.MeasurementFramework.Converters
    ''' <summary>
    ''' Converts four double values to a Thickness element
    ''' </summary>
    ''' <remarks>
    ''' Intended to the converting of margin values.
    ''' </remarks>
    Public Class MultiMarginConverter
        Implements IMultiValueConverter

        Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IMultiValueConverter.Convert
            Dim para As Double()  = GetParameters(parameter)
            Dim left As Double = GetValue(0, values, para)
            Dim top As Double = GetValue(1, values, para)
            Dim right As Double = GetValue(2, values, para)
            Dim bottom As Double = GetValue(3, values, para)
            Return New Thickness(left, top, right, bottom)
        End Function

        Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
            Return Nothing
        End Function

        Private Shared Function GetParameters(parameter As Object) As Double()
            Dim paraSplit As String()  = If(parameter Is Nothing, New String() {}, parameter.ToString().Split(","c))
            Dim paras As Double() = New Double(3) {}

            If parameter Is Nothing OrElse paraSplit.Count() <> 4 Then
                paras(0) = 0
                paras(1) = 0
                paras(2) = 0
                paras(3) = 0
            Else
                For i = 0 To 3
                    paras(i) = System.Convert.ToDouble(paraSplit(i), CultureInfo.InvariantCulture)
                Next
            End If
            Return paras
        End Function

        ''' <summary>
        ''' values must hold at least index + 1 entries. A Nothing or reference-type entry such as a
        ''' string falls back to para(index). With parameter "5,10,5,10" and values {Nothing, 3.0,
        ''' "x", 2}, the result is Thickness(5, 3, 5, 2).
        ''' </summary>
        Private Shared Function GetValue(index As Integer, values As Object(), para As Double()) As Double
            Dim value As Double
            If values(index) Is Nothing OrElse Not values(index).[GetType]().IsValueType() Then
                value = para(index)
            Else
                value = System.Convert.ToDouble(values(index), CultureInfo.InvariantCulture)
            End If
            Return value
        End Function
    End Class
End Namespace
