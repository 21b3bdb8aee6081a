Namespace Obdedex.MeasurementFramework.Units

    ''' <summary>
    ''' Describes a unit, which converts the value of one inner unit
    ''' to the value of another unit
    ''' </summary>
    Public Class InnerUnitPrefixConversionUnit
        Inherits ConversionUnitBase

        Public Sub New(name As String, symbol As String, factor As Double, summand As Double, prefix As Prefix, innerUnit As AtomUnit)
            MyBase.New(name, symbol, factor, summand, prefix, innerUnit)
        End Sub

        Protected Overrides Function ConvertNestedUnit(value As Values.ValueOfDouble) As Values.ValueOfDouble
            Dim unitResult As UnitResult = GetUnits(value)
            Dim neuUnit As New Unit(unitResult.Units.ToArray())
            Dim convertedValue As Double

            ' The direction follows the sign of the exponent. With prefix factor 1 and Factor 10,
            ' a numerator value of 50 gives 5, and a denominator value of 0.5 with exponent -1
            ' gives 0.5·10^1 = 5.
            If UnitToConvertIsInDenominator(unitResult) Then
                convertedValue = value.Data * value.Unit.Prefix.Factor * Me.Factor ^ (unitResult.Exponent * -1) + Me.Summand
            Else
                convertedValue = value.Data * value.Unit.Prefix.Factor / Me.Factor + Me.Summand
            End If

            Return New Values.ValueOfDouble(convertedValue, value.SignificantDigits, neuUnit)
        End Function

        ''' <summary>
        ''' The first InnerUnitPrefixConversionUnit with a nonzero exponent decides. If there is
        ''' none, this throws ArithmeticException.
        ''' </summary>
        Private Function UnitToConvertIsInDenominator(units As UnitResult) As Boolean
            For Each i As UnitWithExponent In units.Units
                If TypeOf i.Unit Is InnerUnitPrefixConversionUnit Then
                    If i.Exponent > 0 Then
                        Return False
                    ElseIf i.Exponent < 0 Then
                        Return True
                    End If
                End If
            Next
            Throw New ArithmeticException("Unit not available or exponent is zero.")
        End Function

        ''' <summary>
        ''' A value in the plain base unit is returned unchanged, as the same instance.
        ''' </summary>
        Protected Overrides Function ConvertOneUnit(value As Values.ValueOfDouble) As Values.ValueOfDouble
            Return value
        End Function

    End Class

End Namespace
