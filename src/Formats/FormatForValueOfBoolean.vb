' Turns a measurement item into its string representation by calling ToString on the item's result
' data. The culture argument is only checked for null and stored on the returned formatted item.
Imports System.Globalization
Imports Obdedex.MeasurementFramework.Measurement

Namespace Obdedex.MeasurementFramework.Formats
    Public Class FormatForValueOfBoolean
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
            ' When Data is Nothing, Value is not set here and keeps whatever the new formatted
            ' item starts with.
            If item.Result.Data IsNot Nothing Then
                result.Value = item.Result.Data.ToString()
            End If

            Return result
        End Function
    End Class
End Namespace
