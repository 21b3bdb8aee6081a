' Turns a SingleMeasurement plus a MeasurementItemIdentifierTriple parameter into display text. It
' looks up the matching item and hands it to a MeasurementItemToValueAndUnit instance. The results
' tell the cases apart: "n.a." for a key the measurement lacks, an empty string for missing or
' wrong-typed inputs, and "error" when the lookup throws. The inner converter catches its own
' failures and returns an empty string.
Imports System.Diagnostics.CodeAnalysis
Imports System.Globalization
Imports System.Windows.Data
Imports Obdedex.MeasurementFramework.Measurement
Imports Obdedex.MeasurementFramework.Types


Namespace Obdedex.MeasurementFramework.Converters

    ''' <summary>
    ''' Converts a <see cref="SingleMeasurement">SingleMeasurement</see> instance to the value and unit of one of its <see cref="MeasurementItem">MeasurementItem</see> instances
    ''' </summary>
    ''' <remarks>The parameter for the conversion must be a <see cref="types.MeasurementItemIdentifierTriple">MeasurementItemIdentifierTriple</see> object</remarks>
    <ValueConversion(GetType(SingleMeasurement), GetType(String))>
    Public Class MeasurementToValueAndUnit
        Implements IValueConverter

        ''' <summary>
        ''' One inner converter is created per instance and reused for every call. It holds no state
        ''' of its own.
        ''' </summary>
        Private ReadOnly _baseConverter As MeasurementItemToValueAndUnit = New MeasurementItemToValueAndUnit()

        <SuppressMessage("Microsoft.Design", "CA1031:DoNotCatchGeneralExceptionTypes")>
        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            Try
                If value IsNot Nothing AndAlso parameter IsNot Nothing Then
                    Dim measurement As SingleMeasurement = TryCast(value, SingleMeasurement)
                    Dim mit = TryCast(parameter, MeasurementItemIdentifierTriple)
                    If measurement IsNot Nothing AndAlso mit IsNot Nothing Then
                        If Not measurement.MeasurementItemCollection.Contains(mit) Then
                            Return "n.a."
                        End If
                        Dim item As MeasurementItem = measurement.MeasurementItemCollection.Item(mit)
                        ' Only the item and the culture are passed on, because the inner converter
                        ' reads neither the target type nor the parameter.
                        Return _baseConverter.Convert(item, Nothing, Nothing, culture)
                    End If
                End If
                Return ""
            Catch ex As Exception
                Return "error"
            End Try
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Throw New NotImplementedException()
        End Function
    End Class

End Namespace
