' Gives a dimensionless ratio: the wave's integral divided by a given number. Both must carry the
' same unit.
Imports Obdedex.MeasurementFramework.Algorithms.Management
Imports Obdedex.MeasurementFramework.Units
Imports Obdedex.MeasurementFramework.Values

Namespace Obdedex.MeasurementFramework.Algorithms
Public Class RatioFromIntegralPerBaseNumberAlgorithm
    Inherits Algorithm(Of WaveAndDoubleAlgorithmInput, ValueOfDouble)

    Private ReadOnly _integralAlgorithm As WaveIntegralAlgorithm

    Public Sub New(integralAlgorithm As WaveIntegralAlgorithm)
        If integralAlgorithm Is Nothing Then
            Throw New ArgumentNullException(NameOf(integralAlgorithm))
        End If
        _integralAlgorithm = integralAlgorithm
    End Sub

    Protected Overrides Function CalculateInternal(input As WaveAndDoubleAlgorithmInput) As ValueOfDouble
        Dim numberValue = input.Number
        ' The integral is computed from the wave alone, ignoring the number.
        Dim integralValue = _integralAlgorithm.Calculate(New WaveAlgorithmInput(input.Wave))
        If Not numberValue.Unit.Equals(integralValue.Unit) Then
            Throw New ArgumentException("Inputs must have same units")
        End If
        ' For example, an integral of 6 over a number of 3 gives 2. A zero number follows Double
        ' division rules.
        Dim value = integralValue.Data / numberValue.Data

        ' The significant digits are taken from the number input.
        Return New ValueOfDouble(value, numberValue.SignificantDigits, StandardUnits.Empty)
    End Function

    Protected Overrides Function CanCalculateInternal(input As WaveAndDoubleAlgorithmInput) As Boolean
        Dim numberUnit = input.Number.Unit
        Dim waveUnit = input.Wave.Unit
        If numberUnit Is Nothing OrElse waveUnit Is Nothing Then

            Return False

        End If
        ' The number's unit must equal the unit the integral would produce for this wave. The
        ' integral is asked first, because GetResultUnit throws for a wave it cannot compute.
        Return _integralAlgorithm.CanCalculate(
                   New WaveAlgorithmInput(input.Wave)) AndAlso
               numberUnit.Equals(_integralAlgorithm.GetResultUnit(New WaveAlgorithmInput(input.Wave)))
    End Function

    Protected Overrides Function GetResultUnitInternal(input As WaveAndDoubleAlgorithmInput) As AtomUnit
        Return StandardUnits.Empty
    End Function

    Protected Overrides Function IsValidResultInternal(value As ValueOfDouble) As Boolean
        ' Only unitless results count as valid.
        Return value.Unit.Equals(StandardUnits.Empty)
    End Function
End Class
End Namespace
