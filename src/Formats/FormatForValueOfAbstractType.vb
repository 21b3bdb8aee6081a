' Produces only a text form of a measurement result of the sensor type. After rejecting a null
' item or culture, it builds a string-representation result tied to this format and culture, then
' fills its value from the label of the result's data.
Imports Obdedex.MeasurementFramework.Measurement
Imports Obdedex.MeasurementFramework.Values

Namespace Obdedex.MeasurementFramework.Formats

''' <summary>
''' Format for a value of an abstract type (<see cref="ValueOfSensorType"/>>).
''' </summary>
Public Class FormatForValueOfAbstractType
    Inherits Format

    ''' <inheritdoc />
    Public Overrides ReadOnly Property SupportsStringRepresentation As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <inheritdoc />
    Public Overrides Function FormatToStringRepresentation(item As MeasurementItem, culture As Globalization.CultureInfo) As FormattedMeasurementItemForStringRepresentation
        If item Is Nothing Then Throw New ArgumentNullException(NameOf(item))
        If culture Is Nothing Then Throw New ArgumentNullException(NameOf(culture))
        Dim formattedItem As New FormattedMeasurementItemForStringRepresentation(Me, item, culture)
        ' TryCast gives Nothing for any other result type, so such results take the empty-string
        ' branch instead of throwing.
        Dim value As ValueOfSensorType = TryCast(item.Result, ValueOfSensorType)
        If value IsNot Nothing AndAlso value.Data IsNot Nothing Then
            formattedItem.Value = value.Data.LabelResource.Label
        Else
            ' Value is assigned on every path, so a missing, foreign or data-less result still
            ' ends with an empty string.
            formattedItem.Value = String.Empty
        End If
        Return formattedItem
    End Function
End Class
End Namespace
