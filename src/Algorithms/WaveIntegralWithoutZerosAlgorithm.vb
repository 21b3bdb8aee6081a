Imports Obdedex.MeasurementFramework.Algorithms.Management
Imports Obdedex.MeasurementFramework.Units

Namespace Obdedex.MeasurementFramework.Algorithms

    ''' <summary>Calculates the integral value of the wave in the unit 'volt*second'. The integral is calculated via the
    ''' trapez-rule. This implementations excludes all values that are 0 from calculation.</summary>
    Public Class WaveIntegralWithoutZerosAlgorithm
        Inherits WaveIntegralAlgorithm

        ''' <summary>Initializes a new instance of the <see cref="WaveIntegralWithoutZerosAlgorithm"/> class.</summary>
        ''' <param name="unitTranslator">Defines how to translate the input unit to the result unit.
        ''' The key of the dictionary entries defines the input unit, the value the unit of the result.</param>
        Public Sub New(unitTranslator As IDictionary(Of AtomUnit, AtomUnit))
            MyBase.New(unitTranslator)
        End Sub

        ''' <inheritdoc />
        Protected Overrides Function ValuesAreValid(thisValue As Single, nextValue As Single) As Boolean
            ' A zero on either side drops the whole pair, not just the zero sample. For example,
            ' samples 2, 0, 2 integrate to 0.
            Return ValuesAreNotZero(nextValue, thisValue) AndAlso MyBase.ValuesAreValid(thisValue, nextValue)
        End Function

        ''' <summary>Determines whether the two values are not 0.</summary>
        Private Shared Function ValuesAreNotZero(nextValue As Single, thisValue As Single) As Boolean
            Return nextValue <> 0 AndAlso thisValue <> 0
        End Function

    End Class

End Namespace
