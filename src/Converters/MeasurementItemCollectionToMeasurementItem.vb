' Looks up one MeasurementItem in a MeasurementItemCollection for a WPF binding, using a
' MeasurementItemIdentifierTriple passed as the converter parameter as the key. Each failure path
' yields MeasurementItem.Empty() rather than Nothing from this method. That covers a missing value
' or parameter, wrong types, an absent key and an exception thrown during the lookup.
Imports System.Diagnostics.CodeAnalysis
Imports System.Globalization
Imports System.Windows.Data
Imports Obdedex.MeasurementFramework.Measurement
Imports Obdedex.MeasurementFramework.Types

Namespace Obdedex.MeasurementFramework.Converters

    ''' <summary>
    ''' Converts a <see cref="MeasurementItemCollection">MeasurementItemCollection</see> instance to a <see cref="MeasurementItem">MeasurementItem</see> instance
    ''' </summary>
    ''' <remarks>The parameter for the conversion must be a <see cref="types.MeasurementItemIdentifierTriple">MeasurementItemIdentifierTriple</see> object</remarks>
    <ValueConversion(GetType(ObservedMeasurementItemCollectionFilter), GetType(MeasurementItem))>
    Public Class MeasurementItemCollectionToMeasurementItem
        Implements IValueConverter

        <SuppressMessage("Microsoft.Design", "CA1031:DoNotCatchGeneralExceptionTypes")>
        Public Function Convert(value As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IValueConverter.Convert
            Try
                If value IsNot Nothing AndAlso parameter IsNot Nothing Then
                    Dim measurementItemCollection As MeasurementItemCollection = TryCast(value, MeasurementItemCollection)
                    Dim mit = TryCast(parameter, MeasurementItemIdentifierTriple)
                    ' TryCast returns Nothing on a type mismatch, so a wrong value or parameter
                    ' type falls through to the Empty result below instead of throwing.
                    If measurementItemCollection IsNot Nothing AndAlso mit IsNot Nothing Then
                        ' Checking Contains first means the indexer is only called with a key the
                        ' collection reports as present.
                        If Not measurementItemCollection.Contains(mit) Then
                            Return MeasurementItem.Empty()
                        End If
                        Return measurementItemCollection.Item(mit)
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
