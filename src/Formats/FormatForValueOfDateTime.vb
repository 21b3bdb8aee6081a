' Formats a date-time measurement item for string representation: the ToString output of the
' result data becomes the Value. The culture argument is only checked for null and stored on the
' returned formatted item.
Imports System.Globalization

Imports Obdedex.MeasurementFramework.Measurement

Namespace Obdedex.MeasurementFramework.Formats
    Public Class FormatForValueOfDateTime
        Inherits Format

        Public Overrides ReadOnly Property SupportsStringRepresentation As Boolean
            Get
                Return True
            End Get
        End Property

        Public Overrides Function FormatToStringRepresentation(ByVal item As MeasurementItem, ByVal culture As CultureInfo) As FormattedMeasurementItemForStringRepresentation
            If item Is Nothing Then Throw New ArgumentNullException("item")
            If culture Is Nothing Then Throw New ArgumentNullException("culture")

            Dim result = New FormattedMeasurementItemForStringRepresentation(Me, item, culture)
            ' A missing Result and missing Data both produce an empty string, so Value is never
            ' left unset by this method.
            If item.Result IsNot Nothing AndAlso item.Result.Data IsNot Nothing Then
                result.Value = item.Result.Data.ToString()
            Else
                result.Value = String.Empty

            End If
            Return result
        End Function
    End Class

End Namespace
