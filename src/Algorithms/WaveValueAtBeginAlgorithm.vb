' Returns the first sample of a wave as a ValueOfDouble in the wave's unit and significant digits.
' A missing or empty sample array yields NaN, which IsValidResultInternal reports as an invalid
' result. Choosing the sample is left to the overridable SetValue, which runs only for non-empty
' arrays. No results are cached, and the class holds no state, so equality depends only on the
' runtime type.
Imports Obdedex.MeasurementFramework.Algorithms.Management
Imports Obdedex.MeasurementFramework.Units
Imports Obdedex.MeasurementFramework.Values

Namespace Obdedex.MeasurementFramework.Algorithms

    Public Class WaveValueAtBeginAlgorithm
        Inherits Algorithm(Of WaveAlgorithmInput, ValueOfDouble)
        Implements IEquatable(Of WaveValueAtBeginAlgorithm)

#Region "Constructor"

        ''' <summary>Initializes a new instance of the <see cref="WaveValueAtBeginAlgorithm"/> class.</summary>
        Public Sub New()

        End Sub

#End Region


#Region "Methods"

#Region "Algorithm Implementation"

        ''' <inheritdoc cref="Algorithm(Of TInput, TResult).CalculateInternal" />
        Protected Overrides Function CalculateInternal(input As WaveAlgorithmInput) As ValueOfDouble
            Dim result As New ValueOfDouble(input.Wave.SignificantDigits, input.Wave.Unit)
            Dim waveArray = input.Wave.Data.Wave
            ' OrElse short-circuits, so Count is never read on a Nothing array.
            If waveArray Is Nothing OrElse waveArray.Count = 0 Then
                result.SetData(Double.NaN)
            Else
                SetValue(waveArray, result)
            End If
            Return result
        End Function

        ''' <summary>
        ''' Precondition: waveArray is not Nothing and has at least one element, so overrides can
        ''' index it without checking.
        ''' </summary>
        Protected Overridable Sub SetValue(waveArray As Single(),
                                         result As ValueOfDouble)
            result.SetData(waveArray.First())
        End Sub

        ''' <inheritdoc cref="Algorithm(Of TInput, TResult).CanCalculateInternal" />
        Protected Overrides Function CanCalculateInternal(input As WaveAlgorithmInput) As Boolean
            ' Any wave is accepted; an empty one still returns a result, flagged invalid through
            ' its NaN value.
            Return True
        End Function

        ''' <inheritdoc cref="Algorithm(Of TInput, TResult).GetResultUnitInternal" />
        Protected Overrides Function GetResultUnitInternal(input As WaveAlgorithmInput) As AtomUnit
            Return input.Wave.Unit
        End Function

        ''' <inheritdoc cref="Algorithm(Of TInput, TResult).IsValidResultInternal" />
        Protected Overrides Function IsValidResultInternal(value As ValueOfDouble) As Boolean
            Return Not Double.IsNaN(value.Data)
        End Function

#End Region

#Region "Equals & GetHashcode"

#Region "IEquatable Implementation"

        ''' <inheritdoc />
        Public Overloads Function Equals(other As WaveValueAtBeginAlgorithm) As Boolean _
        Implements IEquatable(Of WaveValueAtBeginAlgorithm).Equals
            Return True
        End Function

        ''' <inheritdoc />
        Public Overrides Function Equals(obj As Object) As Boolean
            If ReferenceEquals(Nothing, obj) Then Return False
            If ReferenceEquals(Me, obj) Then Return True
            ' The exact type check keeps a subclass that overrides SetValue from comparing equal
            ' to this class.
            If obj.GetType() IsNot Me.GetType() Then Return False
            Return Me.Equals(CType(obj, WaveValueAtBeginAlgorithm))
        End Function

#End Region

        ''' <inheritdoc />
        Public Overrides Function GetHashCode() As Integer
            ' A constant hash matches the type-only equality, so all equal instances share one
            ' hash.
            Return 288.GetHashCode()
        End Function

#End Region

#End Region

    End Class

End Namespace
