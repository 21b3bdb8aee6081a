' Builds a time interval from one or two values given in seconds. One value gives the span from
' zero to that value, and two values give the span between them in ascending order.
' CanCalculateInternal admits only those two counts and only when every unit is seconds.
' IsValidResultInternal rejects spans that are empty or reversed.
Imports Obdedex.MeasurementFramework.Algorithms.Management
Imports Obdedex.MeasurementFramework.Units
Imports Obdedex.MeasurementFramework.Values

Namespace Obdedex.MeasurementFramework.Algorithms
Public Class MainSignalIntervalAlgorithm
    Inherits Algorithm(Of SeveralItemsAlgorithmInput(Of ValueOfDouble), ValueOfTimeInterval)

    Protected Overrides Function CalculateInternal(input As SeveralItemsAlgorithmInput(Of ValueOfDouble)) As ValueOfTimeInterval
        Dim valueUnit = Me.GetResultUnitInternal(input)
        ' A count of 1 starts the interval at zero; any other count takes the two-value path,
        ' which reads only indices 0 and 1.
        If input.Count = 1 Then
            Return CalculateResultWithoutMainSignalInterval(input, valueUnit)
        Else
            Return CalculateResultWithMainSignalInterval(input, valueUnit)
        End If
    End Function

    Private Shared Function CalculateResultWithMainSignalInterval(input As SeveralItemsAlgorithmInput(Of ValueOfDouble), unit As AtomUnit) As ValueOfTimeInterval
        Dim firstValue = input(0)
        Dim secondValue = input(1)

        ' Min and Max sort the two values, so input order does not matter: 4.2 and 1.5 give the
        ' interval 1.5 to 4.2.
        Dim signalStartTime = Math.Min(firstValue.Data, secondValue.Data)
        Dim signalEndTime = Math.Max(secondValue.Data, firstValue.Data)

        ' The less precise of the two inputs sets the result's significant digits.
        Dim significantDigits = Math.Min(firstValue.SignificantDigits, secondValue.SignificantDigits)

        Return BuildResult(signalStartTime, signalEndTime, significantDigits, unit)
    End Function

    Private Shared Function CalculateResultWithoutMainSignalInterval(input As SeveralItemsAlgorithmInput(Of ValueOfDouble), unit As AtomUnit) As ValueOfTimeInterval
        Dim firstValue = input(0)

        ' With a single value the interval starts at zero, so a value of 0 or less yields a span
        ' that IsValidResultInternal rejects.
        Dim signalStartTime = 0R
        Dim signalEndTime = firstValue.Data

        Dim significantDigits = firstValue.SignificantDigits

        Return BuildResult(signalStartTime, signalEndTime, significantDigits, unit)
    End Function

    Private Shared Function BuildResult(startTime As Double, endTime As Double, significantDigits As Integer, unit As AtomUnit) As ValueOfTimeInterval
        Dim result = New TimeIntervalData(startTime, endTime)

        Return New ValueOfTimeInterval(result, significantDigits, unit)
    End Function

    Protected Overrides Function CanCalculateInternal(input As SeveralItemsAlgorithmInput(Of ValueOfDouble)) As Boolean
        Return (input.Count = 1 OrElse input.Count = 2) AndAlso AllUnitsAreSecond(input)
    End Function

    Private Function AllUnitsAreSecond(input As SeveralItemsAlgorithmInput(Of ValueOfDouble)) As Boolean
        For i As Integer = 0 To input.Count - 1
            ' Units are compared by value, because StandardUnits.Second is a new instance on each
            ' read.
            If Not input.Item(i).Unit.Equals(Units.StandardUnits.Second) Then Return False
        Next
        Return True
    End Function

    Protected Overrides Function GetResultUnitInternal(input As SeveralItemsAlgorithmInput(Of ValueOfDouble)) As AtomUnit
        Return Units.StandardUnits.Second
    End Function

    Protected Overrides Function IsValidResultInternal(value As ValueOfTimeInterval) As Boolean
        ' Start must be strictly below stop, so two equal input values give an invalid result.
        Return value.Data.StartTimeInSeconds < value.Data.StopTimeInSeconds AndAlso
                value.Unit.Equals(Units.StandardUnits.Second)
    End Function
End Class
End Namespace
