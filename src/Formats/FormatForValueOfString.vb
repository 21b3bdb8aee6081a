Imports System.Globalization
Imports Obdedex.MeasurementFramework.Values
Imports Obdedex.LogWrapper
Imports Obdedex.MeasurementFramework.Formats
Imports Obdedex.MeasurementFramework.Measurement

Namespace Obdedex.MeasurementFramework.Formats

''' <summary>
''' Text format that shows the result data through its ToString.
''' </summary>
Public Class FormatForValueOfString
    Inherits Format

    Public Overrides ReadOnly Property SupportsStringRepresentation() As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' The result data's type is not checked here, unlike the numeric format, so any data type is
    ''' accepted and shown through its own ToString.
    ''' </summary>
    Public Overrides Function FormatToStringRepresentation(ByVal item As MeasurementItem, ByVal culture As CultureInfo) As FormattedMeasurementItemForStringRepresentation
        If item Is Nothing Then
            Throw New ArgumentNullException("item")
        End If

        If culture Is Nothing Then
            Throw New ArgumentNullException("culture")
        End If

        ' The base representation is built first, so its other fields come from the item and
        ' culture, and only Value may be replaced afterwards.
        Dim returnValue As New FormattedMeasurementItemForStringRepresentation(Me, item, culture)
        ' With null data, Value keeps whatever the base representation set.
        If (item.Result.Data IsNot Nothing) Then
            ' ToString is called without the culture argument, so a Double result, for example, is
            ' formatted with the current thread's culture, not the one passed in.
            returnValue.Value = item.Result.Data.ToString()
        End If

        Return returnValue
    End Function

End Class

End Namespace
