' Runs a strongly typed algorithm behind an untyped interface. Each untyped entry point first
' tries to cast the AlgorithmInput to TInput with TryCast, and only then calls the matching
' MustOverride hook that subclasses supply. Calculate runs the CanCalculate gate first, so an
' input of the wrong type or one that CanCalculateInternal rejects yields Nothing instead of an
' exception. IsValidResult works the same way on the output side: the ValueBase is cast to
' TResult, and only then does IsValidResultInternal get to judge it.
Imports Obdedex.MeasurementFramework.Units
Imports Obdedex.MeasurementFramework.Values

Namespace Obdedex.MeasurementFramework.Algorithms.Management
Public MustInherit Class Algorithm(Of TInput As AlgorithmInput, TResult As ValueBase)
    Implements IAlgorithmBase(Of TResult)

    Protected MustOverride Function CalculateInternal(input As TInput) As TResult

    Protected MustOverride Function CanCalculateInternal(input As TInput) As Boolean

    Protected MustOverride Function GetResultUnitInternal(input As TInput) As AtomUnit

    Protected MustOverride Function IsValidResultInternal(value As TResult) As Boolean

    Private Function CalculateBase(input As AlgorithmInput) As ValueBase Implements IAlgorithmBase.Calculate
        Return Me.Calculate(input)
    End Function

    Public Function Calculate(input As AlgorithmInput) As TResult
        ' This gate covers both a failed cast and a rejection by CanCalculateInternal, so the
        ' CType below never sees an input of the wrong type.
        If Not Me.CanCalculate(input) Then
            Return Nothing
        End If
        Return CalculateInternal(CType(input, TInput))
    End Function

    Public Function Calculate(input As TInput) As TResult
        ' Widening to AlgorithmInput sends the typed call through the same CanCalculate gate
        ' instead of calling CalculateInternal directly.
        Return Me.Calculate(CType(input, AlgorithmInput))
    End Function

    Public Function CanCalculate(input As AlgorithmInput) As Boolean Implements IAlgorithmBase.CanCalculate
        If (Not CanBeConvertedToT(input)) Then Return False
        Return CanCalculateInternal(CType(input, TInput))
    End Function

    Private Shared Function CanBeConvertedToT(input As AlgorithmInput) As Boolean
        Dim result = TryCast(input, TInput)
        If result Is Nothing Then
            Return False
        Else
            Return True
        End If
    End Function

    Public Function GetResultUnit(input As AlgorithmInput) As AtomUnit
        ' An input of the wrong type gives StandardUnits.Empty rather than an exception, which
        ' matches how Calculate handles the same case.
        If Not CanBeConvertedToT(input) Then Return StandardUnits.Empty
        Return GetResultUnitInternal(CType(input, TInput))
    End Function


    Friend Function IsValidResult(value As ValueBase) As Boolean
        ' A Nothing value, or a ValueBase of another subtype, fails this cast and is reported as
        ' invalid without calling the subclass.
        Dim valTResult = TryCast(value, TResult)
        If (valTResult Is Nothing) Then
            Return False
        Else
            Return IsValidResult(valTResult)
        End If
    End Function

    ' explicit interface implementation
    Private Function IsValidResultBase(value As ValueBase) As Boolean Implements IAlgorithmBase.IsValidResult
        Return Me.IsValidResult(value)
    End Function

    Private Function IsValidResult(value As TResult) As Boolean Implements IAlgorithmBase(Of TResult).IsValidResultInternal
        Return IsValidResultInternal(value)
    End Function
End Class
End Namespace
