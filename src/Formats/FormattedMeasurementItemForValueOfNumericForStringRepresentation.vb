Imports System.ComponentModel
Imports System.Globalization
Imports Obdedex.MeasurementFramework.Measurement
Imports Obdedex.MeasurementFramework.Obdedex.MeasurementFramework.Formats
Imports Obdedex.MeasurementFramework.Units
Imports Obdedex.MeasurementFramework.Values

Namespace Obdedex.MeasurementFramework.Formats

    ''' <summary>
    ''' Text of a numeric value with unit, built from the settings of a
    ''' <see cref="FormatForValueOfNumeric"/>: the value is converted to its display unit, rounded
    ''' to its significant digits (limited by DisplayPrecision), scaled with a prefix (ScaleMode
    ''' Auto, or ScaleModeFixPrefix with ScaleMode Fix) or shown as a percentage, and written with
    ''' at most DecimalDigits decimals. Value and Unit are computed again when a setting of the
    ''' format or a display-unit conversion changes.
    ''' </summary>
    Public Class FormattedMeasurementItemForValueOfNumericForStringRepresentation
        Inherits FormattedMeasurementItemForStringRepresentation

        ''' <summary>
        ''' The largest and smallest power of ten chosen by ScaleMode Auto (yotta, yocto).
        ''' </summary>
        Private Const MaxAutoExponent As Integer = 24

        Private ReadOnly _numericFormat As FormatForValueOfNumeric
        Private ReadOnly _displayUnitConverter As DisplayUnitConverter
        Private _isDisposed As Boolean

        ''' <summary>
        ''' Formats the item at once and keeps the text current until disposed.
        ''' </summary>
        ''' <param name="format">The numeric format whose settings are used.</param>
        ''' <param name="item">The item; its result is a ValueWithPrecisionAndUnit.</param>
        ''' <param name="culture">The culture for the number text.</param>
        ''' <param name="unitConversions">The display-unit conversions by base unit.</param>
        Public Sub New(format As FormatForValueOfNumeric,
                       item As MeasurementItem,
                       culture As CultureInfo,
                       unitConversions As UnitConversionCollection)
            MyBase.New(format, item, culture)
            Me._numericFormat = format
            Me._displayUnitConverter = New DisplayUnitConverter(format, unitConversions)
            AddHandler Me._displayUnitConverter.ValueAndUnitRecalculationNeeded, AddressOf OnValueAndUnitRecalculationNeeded
            Me.Recalculate()
        End Sub

        Protected Overrides Sub OnFormatPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
            Me.Recalculate()
        End Sub

        Private Sub OnValueAndUnitRecalculationNeeded(sender As Object, e As EventArgs)
            Me.Recalculate()
        End Sub

        ''' <summary>
        ''' Sets Value and Unit from the item's result and the format's current settings. A result
        ''' without data gives two empty texts.
        ''' </summary>
        Private Sub Recalculate()
            Dim result As ValueBase = Me.Item.Result
            If result Is Nothing OrElse result.Data Is Nothing Then
                Me.Value = String.Empty
                Me.Unit = String.Empty
                Return
            End If

            Dim valueOfDouble = TryCast(result, ValueOfDouble)
            If valueOfDouble Is Nothing Then
                ' Other values with a unit (e.g. pulses) have no numeric data to convert or scale.
                Me.Value = Convert.ToString(result.Data, Me.Culture)
                Me.Unit = DirectCast(result, IHaveAUnit).Unit.SymbolForPrefixAndUnit()
                Return
            End If

            Dim displayValue As ValueOfDouble = Me._displayUnitConverter.ConvertToDisplayUnit(valueOfDouble)
            Dim significantDigits As Integer = Math.Min(displayValue.SignificantDigits, Me._numericFormat.DisplayPrecision)
            Dim number As Double = displayValue.Data
            Dim unitText As String

            If Me._numericFormat.UsePercentage Then
                number = RoundToSignificantDigits(number * 100, significantDigits)
                unitText = "%"
            Else
                Dim unit As AtomUnit = displayValue.Unit
                ' The prefix the unit's symbol shows unscaled; a composite unit without its own
                ' symbol carries the metric prefixes of its inner units (as Unit builds its symbol).
                Dim currentPrefix As Prefix = unit.Prefix.GetPrefixForFactor(GetInnerPrefixSum(unit))
                Dim targetPrefix As Prefix = Me.GetTargetPrefix(unit, currentPrefix, RoundToSignificantDigits(number, significantDigits))

                number = RoundToSignificantDigits(number * currentPrefix.Factor / targetPrefix.Factor, significantDigits)
                unitText = unit.SymbolForPrefixAndUnit(Convert.ToInt32(targetPrefix.Prefix) - Convert.ToInt32(currentPrefix.Prefix))
            End If

            Me.Value = Me.ToNumberText(number, significantDigits)
            Me.Unit = unitText
        End Sub

        ''' <summary>
        ''' ScaleMode Fix: the format's fixed prefix when it is of the unit's prefix kind (the
        ''' default empty prefix keeps the unit as it is). ScaleMode Auto: the power of ten in steps
        ''' of three that leaves 1 to 999 before the unit, as far as the unit's prefix kind has it.
        ''' </summary>
        Private Function GetTargetPrefix(unit As AtomUnit, currentPrefix As Prefix, roundedNumber As Double) As Prefix
            If Me._numericFormat.ScaleMode = ScaleMode.Fix Then
                Dim fixPrefix As Prefix = Me._numericFormat.ScaleModeFixPrefix
                If fixPrefix IsNot Nothing AndAlso fixPrefix.PrefixEnumType Is currentPrefix.PrefixEnumType Then
                    Return fixPrefix
                End If
                Return currentPrefix
            End If

            ' No scaling without a unit symbol, for prefixes that stand for a whole unit (minute,
            ' hour) and for numbers without a magnitude.
            If String.IsNullOrEmpty(unit.SymbolForPrefixAndUnit()) OrElse currentPrefix.PrefixReplacesUnitSymbol OrElse
               roundedNumber = 0 OrElse Double.IsNaN(roundedNumber) OrElse Double.IsInfinity(roundedNumber) Then
                Return currentPrefix
            End If

            Dim currentExponent As Integer = Convert.ToInt32(currentPrefix.Prefix)
            Dim exponent As Integer = CInt(Math.Floor(Math.Log10(Math.Abs(roundedNumber)))) + currentExponent
            Dim targetExponent As Integer = CInt(Math.Floor(exponent / 3.0)) * 3
            targetExponent = Math.Max(-MaxAutoExponent, Math.Min(MaxAutoExponent, targetExponent))
            ' Prefix kinds without every power of three (time prefixes above none, the empty
            ' prefix) step back towards no prefix.
            While targetExponent <> 0 AndAlso Not [Enum].IsDefined(currentPrefix.PrefixEnumType, [Enum].ToObject(currentPrefix.PrefixEnumType, targetExponent))
                targetExponent -= Math.Sign(targetExponent) * 3
            End While

            Return currentPrefix.GetPrefixForFactor(targetExponent - currentExponent)
        End Function

        ''' <summary>
        ''' The inner prefixes that a unit without its own symbol shows on its own prefix; 0 for
        ''' other units.
        ''' </summary>
        Private Shared Function GetInnerPrefixSum(unit As AtomUnit) As Integer
            Dim composite = TryCast(unit, Units.Unit)
            If composite Is Nothing OrElse composite.HasOwnSymbol Then Return 0
            Return composite.GetInnerPrefixSum()
        End Function

        ''' <summary>
        ''' Rounds to the number of significant digits (half away from zero); Integer.MaxValue and
        ''' more digits than a Double holds leave the number as it is.
        ''' </summary>
        Private Shared Function RoundToSignificantDigits(number As Double, significantDigits As Integer) As Double
            If significantDigits > 15 OrElse number = 0 OrElse Double.IsNaN(number) OrElse Double.IsInfinity(number) Then
                Return number
            End If
            Dim magnitude As Double = Math.Pow(10, Math.Floor(Math.Log10(Math.Abs(number))) + 1 - significantDigits)
            Return Math.Round(number / magnitude, MidpointRounding.AwayFromZero) * magnitude
        End Function

        ''' <summary>
        ''' With limited precision the decimals show every significant digit (trailing zeros
        ''' included); with unlimited precision trailing zeros are dropped. Never more than
        ''' DecimalDigits decimals.
        ''' </summary>
        Private Function ToNumberText(number As Double, significantDigits As Integer) As String
            Dim maxDecimals As Integer = Me._numericFormat.DecimalDigits
            If significantDigits = Integer.MaxValue OrElse Double.IsNaN(number) OrElse Double.IsInfinity(number) Then
                Dim pattern As String = If(maxDecimals = 0, "0", "0." & New String("#"c, maxDecimals))
                Return number.ToString(pattern, Me.Culture)
            End If

            Dim integerDigits As Integer = If(number = 0, 1, CInt(Math.Floor(Math.Log10(Math.Abs(number)))) + 1)
            Dim decimals As Integer = Math.Max(0, Math.Min(maxDecimals, significantDigits - integerDigits))
            Return number.ToString("F" & decimals.ToString(CultureInfo.InvariantCulture), Me.Culture)
        End Function

        Protected Overrides Sub Dispose(disposing As Boolean)
            If Not Me._isDisposed AndAlso disposing Then
                RemoveHandler Me._displayUnitConverter.ValueAndUnitRecalculationNeeded, AddressOf OnValueAndUnitRecalculationNeeded
                Me._displayUnitConverter.Dispose()
            End If
            Me._isDisposed = True
            MyBase.Dispose(disposing)
        End Sub

    End Class

End Namespace
