Imports System.Globalization
Imports Obdedex.MeasurementFramework.Algorithms.Management
Imports Obdedex.MeasurementFramework.Common
Imports Obdedex.MeasurementFramework.Units
Imports Obdedex.MeasurementFramework.Values

Namespace Obdedex.MeasurementFramework.Algorithms

    ''' <summary>Calculates the integral value of the wave in the unit 'volt*second'. The integral is calculated via the
    ''' trapez-rule. You can control by overriding the <see cref="ValuesAreValid" />-method if the values of 0 are
    ''' taken into account during the calculation.</summary>
    Public Class WaveIntegralAlgorithm
        Inherits Algorithm(Of WaveAlgorithmInput, ValueOfDouble)
        Implements IEquatable(Of WaveIntegralAlgorithm)

#Region "Fields"

        ''' <summary>Translates the unit of the wave to the result unit.</summary>
        Private ReadOnly _unitTranslator As ReadOnlyDictionary(Of AtomUnit, AtomUnit)

        ''' <summary>
        ''' Results are kept per wave for the lifetime of this instance.
        ''' </summary>
        Private ReadOnly _cache As New AlgorithmCache()

#End Region

#Region "Constructor"

        ''' <summary>Initializes a new instance of the <see cref="WaveIntegralAlgorithm"/> class.</summary>
        ''' <param name="unitTranslator">Defines how to translate the input unit to the result unit.
        ''' The key of the dictionary entries defines the input unit, the value the unit of the result.</param>
        Public Sub New(unitTranslator As IDictionary(Of AtomUnit, AtomUnit))
            If unitTranslator Is Nothing Then
                Throw New ArgumentNullException(NameOf(unitTranslator))
            End If
            Me._unitTranslator = New ReadOnlyDictionary(Of AtomUnit, AtomUnit)(unitTranslator)
        End Sub

#End Region

#Region "Methods"

#Region "Algorithm Implementation"

        ''' <inheritdoc cref="Algorithm(Of TInput, TResult).CalculateInternal" />
        Protected Overrides Function CalculateInternal(input As WaveAlgorithmInput) As ValueOfDouble
            Dim result As ValueBase = Nothing
            ' A wave that was already calculated returns its stored result without recomputing.
            If _cache.TryGetValue(input.Wave, result) Then
                Return DirectCast(result, ValueOfDouble)
            End If
            result = CalculateResult(input)
            _cache.Add(input.Wave, result)
            Return DirectCast(result, ValueOfDouble)
        End Function

        Private Function CalculateResult(input As WaveAlgorithmInput) As ValueBase
            Dim array = input.Wave.Data.Wave
            Dim sum As Double = 0
            ' This runs over adjacent sample pairs. Fewer than two samples leave the sum at 0, not
            ' NaN.
            For i = 0 To array.Count() - 2
                Dim thisValue = array(i)
                Dim nextValue = array(i + 1)
                If ValuesAreValid(thisValue, nextValue) Then
                    ' Each valid pair adds its trapezoid height, which is scaled by the interval
                    ' at the end. For example, samples 1, 3, 5 at 0.1 s give (2 + 4) * 0.1 = 0.6.
                    sum += GetAverage(thisValue, nextValue)
                ElseIf ValueIsValid(thisValue) Then
                    ' The next value is invalid, so the pair starting with it is skipped as well;
                    ' under the shown rules that pair would be rejected anyway.
                    i += 1
                End If
            Next
            Return New ValueOfDouble(sum * input.Wave.Data.SampleInterval,
                                     input.Wave.SignificantDigits, GetResultUnit(input))
        End Function

        ''' <summary>Get the average of the thisValue and nextValue.</summary>
        Private Shared Function GetAverage(thisValue As Single, nextValue As Single) As Double
            ' Both operands are Single, so the sum and the halving happen in Single precision
            ' before widening to Double.
            Return (thisValue + nextValue) / 2
        End Function

        ''' <summary>Checks if the specified value is valid.</summary>
        Private Function ValueIsValid(thisValue As Single) As Boolean
            Return ValuesAreValid(thisValue, thisValue)
        End Function

        ''' <summary>Determines whether both values are valid.</summary>
        Protected Overridable Function ValuesAreValid(thisValue As Single, nextValue As Single) As Boolean
            Return Not OneOrMoreValuesAreNaN(thisValue, nextValue)
        End Function

        ''' <summary>Determines if the values are a Nan</summary>
        Private Shared Function OneOrMoreValuesAreNaN(thisValue As Single, nextValue As Single) As Boolean
            Return (Single.IsNaN(nextValue) OrElse Single.IsNaN(thisValue))
        End Function

        ''' <inheritdoc cref="Algorithm(Of TInput, TResult).CanCalculateInternal" />
        Protected Overrides Function CanCalculateInternal(input As WaveAlgorithmInput) As Boolean
            ' Only units present in the translator are accepted; GetResultUnitInternal throws for
            ' any other unit.
            Return _unitTranslator.ContainsKey(input.Wave.Unit)
        End Function

        ''' <inheritdoc cref="Algorithm(Of TInput, TResult).GetResultUnitInternal" />
        Protected Overrides Function GetResultUnitInternal(input As WaveAlgorithmInput) As AtomUnit
            Try
                Return Me._unitTranslator(input.Wave.Unit)
            Catch e As KeyNotFoundException
                ' This rethrows with the unit's name and symbol and keeps the original exception
                ' as the inner one.
                Throw New KeyNotFoundException(
                    String.Format(CultureInfo.CurrentCulture,
                                  "The unit {0} ({1}) was not found in the unit translation dictionary.",
                                  input.Wave.Unit.Name,
                                  input.Wave.Unit.Symbol), e)
            End Try
        End Function

        ''' <inheritdoc cref="Algorithm(Of TInput, TResult).IsValidResultInternal" />
        Protected Overrides Function IsValidResultInternal(value As ValueOfDouble) As Boolean
            Return Not Double.IsNaN(value.Data)
        End Function

#End Region

#Region "Equals & GetHashcode"

#Region "IEquatable Implementation"

        ''' <inheritdoc />
        Public Overloads Function Equals(other As WaveIntegralAlgorithm) As Boolean _
            Implements IEquatable(Of WaveIntegralAlgorithm).Equals
            If ReferenceEquals(Nothing, other) Then Return False
            If ReferenceEquals(Me, other) Then Return True
            ' Entries are ordered by key symbol, so translators with the same entries compare
            ' equal regardless of insertion order.
            Return _unitTranslator.OrderBy(Function(entry) entry.Key.Symbol).SequenceEqual(
                other._unitTranslator.OrderBy(Function(entry) entry.Key.Symbol))
        End Function

        ''' <inheritdoc />
        Public Overrides Function Equals(obj As Object) As Boolean
            If ReferenceEquals(Nothing, obj) Then Return False
            If ReferenceEquals(Me, obj) Then Return True
            ' The exact type must match, so a WaveIntegralWithoutZerosAlgorithm never equals a
            ' WaveIntegralAlgorithm with the same translator.
            If obj.GetType() IsNot Me.GetType() Then Return False
            Return Me.Equals(CType(obj, WaveIntegralAlgorithm))
        End Function

#End Region

        ''' <inheritdoc />
        Public Overrides Function GetHashCode() As Integer
            If _unitTranslator Is Nothing Then
                Return 0
            End If
            ' Only the entry count is hashed, which stays consistent with Equals because equal
            ' translators have equal counts.
            Return _unitTranslator.Count.GetHashCode()
        End Function

#End Region

#End Region

    End Class

End Namespace
