' Computes the ratio of two wave integrals. Both waves are wrapped as single-wave inputs and
' integrated by the shared WaveIntegralAlgorithm. The first integral is then divided by the
' second, after the second is rescaled by its prefix factor. The result unit is built the same way
' from the two integral units, so both the number and its unit depend on PrefixForWave2. Results
' that are NaN or infinite are rejected as invalid.
Imports Obdedex.MeasurementFramework.Algorithms.Management
Imports Obdedex.MeasurementFramework.Units
Imports Obdedex.MeasurementFramework.Values

Namespace Obdedex.MeasurementFramework.Algorithms
Public Class DoseRatioAlgorithm
    Inherits Algorithm(Of TwoWavesAlgorithmInput, ValueOfDouble)

    Private ReadOnly _waveIntegralAlgorithm As WaveIntegralAlgorithm

    Public Sub New(waveIntegralAlgorithm As WaveIntegralAlgorithm)
        Me._waveIntegralAlgorithm = waveIntegralAlgorithm
    End Sub

    Protected Overrides Function CalculateInternal(input As TwoWavesAlgorithmInput) As ValueOfDouble

        Dim waveInputs = GetWaveInput(input)
        Dim integralWave As ValueOfDouble = Me._waveIntegralAlgorithm.Calculate(waveInputs.Item1)
        Dim integralDoseWave As ValueOfDouble = Me._waveIntegralAlgorithm.Calculate(waveInputs.Item2)

        Dim result = New ValueOfDouble(integralWave.SignificantDigits, GetResultUnit(input))

        ' Data is set only when both integrals exist; otherwise the result keeps its unset data.
        If Not integralWave Is Nothing AndAlso Not integralDoseWave Is Nothing Then
            ' The dose integral is divided by the prefix factor before it becomes the divisor: an
            ' integral of 6 with a factor of 1000 becomes 0.006, and a first integral of 3 then
            ' gives a ratio of 500.
            Dim integralDoseWaveValue As Double = integralDoseWave.Data / input.PrefixForWave2.Factor
            result.SetData(integralWave.Data / integralDoseWaveValue)
        End If

        Return result
    End Function

    Private Shared Function GetWaveInput(input As TwoWavesAlgorithmInput) As Tuple(Of WaveAlgorithmInput, WaveAlgorithmInput)

        Dim inputWave1 = New WaveAlgorithmInput(input.Wave1)
        Dim inputWave2 = New WaveAlgorithmInput(input.Wave2)

        Return New Tuple(Of WaveAlgorithmInput, WaveAlgorithmInput)(inputWave1, inputWave2)

    End Function

    Protected Overrides Function CanCalculateInternal(input As TwoWavesAlgorithmInput) As Boolean
        Dim waveInputs = GetWaveInput(input)
        Return Me._waveIntegralAlgorithm.CanCalculate(waveInputs.Item1) AndAlso
            Me._waveIntegralAlgorithm.CanCalculate(waveInputs.Item2)
    End Function

    Protected Overrides Function GetResultUnitInternal(input As TwoWavesAlgorithmInput) As AtomUnit
        Dim resultUnit As AtomUnit
        Dim unitWave1 = Me.GetIntegralUnit(input.Wave1, New SIMetricPrefix(MetricPrefix.None))
        Dim unitWave2 = Me.GetIntegralUnit(input.Wave2, input.PrefixForWave2)

        ' Equal units cancel to a dimensionless result, while different units form the wave 1 unit
        ' over the wave 2 unit, with exponents 1 and -1.
        If Not unitWave1.Equals(unitWave2) Then
            resultUnit = New Unit(New UnitWithExponent() {
                unitWave1.ToUnitWithExponent(1),
                unitWave2.ToUnitWithExponent(-1)
            })
        Else
            resultUnit = StandardUnits.Empty
        End If
        Return resultUnit
    End Function

    Private Function GetIntegralUnit(wave As ValueOfWave, prefix As IUnitPrefix) As Unit
        Dim measurementItemInput = New WaveAlgorithmInput(wave)
        Dim integralUnit As AtomUnit = Me._waveIntegralAlgorithm.GetResultUnit(measurementItemInput)
        ' The given prefix is converted to an integer and passed to GetPrefixForFactor on the
        ' integral unit's own prefix, and wave 1 always passes MetricPrefix.None.
        Return New Unit(integralUnit.Prefix.GetPrefixForFactor(Convert.ToInt32(prefix.Prefix)),
                             New UnitWithExponent() {integralUnit.ToUnitWithExponent()})
    End Function

    Protected Overrides Function IsValidResultInternal(value As ValueOfDouble) As Boolean
        ' A zero dose integral makes the division produce infinity or NaN, which this check
        ' rejects.
        Return Not Double.IsNaN(value.Data) AndAlso Not Double.IsInfinity(value.Data)
    End Function
End Class
End Namespace
