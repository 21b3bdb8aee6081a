Namespace Obdedex.MeasurementFramework.Units

    Public Class ConversionUnit
        Inherits ConversionUnitBase

        Public Sub New(name As String, symbol As String, factor As Double, summand As Double, prefix As Prefix, innerUnit As AtomUnit)
            MyBase.New(name, symbol, factor, summand, prefix, innerUnit)
        End Sub

        ''' <summary>
        ''' Used when the base unit sits inside a compound unit. Computes Data·Factor^Exponent +
        ''' Summand with the base unit's exponent; for example, 4 with factor 100, summand 0 and
        ''' exponent 2 gives 40000.
        ''' </summary>
        Protected Overrides Function ConvertNestedUnit(value As Values.ValueOfDouble) As Values.ValueOfDouble
            Dim unitResult As UnitResult = GetUnits(value)
            Dim neuUnit As New Unit(unitResult.Units.ToArray())

            Dim convertedValue As Double = value.Data * Me.Factor ^ unitResult.Exponent
            convertedValue = convertedValue + Summand
            Return New Values.ValueOfDouble(convertedValue, value.SignificantDigits, neuUnit)
        End Function

        ''' <summary>
        ''' Linear mapping Data·Factor + Summand. For example, Celsius turns 300 K into 26.85.
        ''' </summary>
        Protected Overrides Function ConvertOneUnit(value As Values.ValueOfDouble) As Values.ValueOfDouble
            Dim converted = New Values.ValueOfDouble(value.SignificantDigits, Me)
            converted.SetData(value.Data * Me.Factor + Summand)
            Return converted
        End Function

    End Class

End Namespace
