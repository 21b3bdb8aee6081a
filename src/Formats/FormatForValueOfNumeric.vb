Imports System.Globalization
Imports Obdedex.MeasurementFramework.Formats
Imports Obdedex.MeasurementFramework.Measurement
Imports Obdedex.MeasurementFramework.Types
Imports Obdedex.MeasurementFramework.Values
Imports Obdedex.MeasurementFramework.Units

Namespace Obdedex.MeasurementFramework.Formats


''' <summary>
''' Numeric format whose string output goes through the shared unit conversions of
''' StandardFormatFactory.
''' </summary>
Public Class FormatForValueOfNumeric
    Inherits FormatWithUnit

    Private _UsePercentage As Boolean

    Public Property UsePercentage() As Boolean
        Get
            Return _UsePercentage
        End Get
        Set(ByVal value As Boolean)
            _UsePercentage = value
            ' The change notification is raised on every assignment, with no check against the old
            ' value, so listeners see each set even when the value stays the same.
            OnPropertyChanged("UsePercentage")
        End Set
    End Property

    Public Overrides ReadOnly Property SupportsStringRepresentation() As Boolean
        Get
            ' The value is fixed, so callers may always ask this format for a string
            ' representation.
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Both arguments are checked first, so a null item or culture fails here rather than inside
    ''' one of the representation constructors.
    ''' </summary>
    Public Overrides Function FormatToStringRepresentation(ByVal item As MeasurementItem, ByVal culture As CultureInfo) As FormattedMeasurementItemForStringRepresentation
        If item Is Nothing Then
            Throw New ArgumentNullException("item")
        End If

        If culture Is Nothing Then
            Throw New ArgumentNullException("culture")
        End If

        ' Values that are not ValueWithPrecisionAndUnit get the plain representation with no
        ' numeric formatting or unit conversion.
        If Not IsItemsValueFormatTypeCompatible(item, GetType(ValueWithPrecisionAndUnit(Of ))) Then
            Return New FormattedMeasurementItemForStringRepresentation(Me, item, culture)
        End If

        ' The numeric representation gets this format, the item, the culture and the conversions
        ' read from StandardFormatFactory.UnitConverconversions, so unit conversion comes from
        ' that factory rather than from this format.
        Return New FormattedMeasurementItemForValueOfNumericForStringRepresentation(Me, item, culture, StandardFormatFactory.UnitConverconversions)
    End Function

End Class

End Namespace
