' Picks one MeasurementItem out of a SingleMeasurement's item collection for a WPF binding, keyed
' by a MeasurementItemIdentifierTriple given as the converter parameter. It does the same lookup
' as the collection-based converter but starts one level higher. Every unusable input, missing key
' or exception is answered with MeasurementItem.Empty(), so the target gets an empty item rather
' than Nothing from this method.
Imports System.Diagnostics.CodeAnalysis
Imports System.Globalization
Imports System.Windows.Data
Imports Obdedex.MeasurementFramework.Measurement
Imports Obdedex.MeasurementFramework.Types

Namespace Obdedex.MeasurementFramework.Converters

    ''' <summary>
    ''' Converts a <see cref="SingleMeasurement">SingleMeasurement</see> instance to a <see cref="MeasurementItem">MeasurementItem</see> instance
    ''' </summary>
    ''' <remarks>The parameter for the conversion must be a <see cref="types.MeasurementItemIdentifierTriple">MeasurementItemIdentifierTriple</see> object</remarks>
    <ValueConversion(GetType(SingleMeasurement), GetType(MeasurementItem))>
    Public Class MeasurementToMeasurementItem
        Implements IValueConverter

        <SuppressMessage("Microsoft.Design", "CA1031:DoNotCatchGeneralExceptionTypes")>
        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            Try
                If value IsNot Nothing AndAlso parameter IsNot Nothing Then
                    Dim measurement As SingleMeasurement = TryCast(value, SingleMeasurement)
                    Dim mit = TryCast(parameter, MeasurementItemIdentifierTriple)
                    If measurement IsNot Nothing AndAlso mit IsNot Nothing Then
                        ' Contains is checked before the indexer, so an absent key falls through
                        ' to the empty item instead of depending on how the indexer treats unknown
                        ' keys.
                        If measurement.MeasurementItemCollection.Contains(mit) Then
                            Return measurement.MeasurementItemCollection.Item(mit)
                        End If
                    End If
                End If
                Return MeasurementItem.Empty()
            Catch ex As Exception
                Return MeasurementItem.Empty()
            End Try
        End Function

        Public Function ConvertBack(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
            Throw New NotImplementedException()
        End Function
    End Class

End Namespace
