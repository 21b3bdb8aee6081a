' Runs each parametrized algorithm of a virtual-measurement configuration in configuration order
' and joins their results into one list, logging how long each algorithm took. Each algorithm sees
' the results of all algorithms before it, so the order of ParametrizedAlgorithms matters.
Imports System.Diagnostics
Imports Obdedex.LogWrapper

Namespace Obdedex.MeasurementFramework.Measurement

    Public NotInheritable Class MeasurementCalculator

        Private Shared ReadOnly Log As Logger = New Logger()

        Private Sub New()
            'prevent creation of an instance
        End Sub
        Public Shared Function CalculateAlgorithmResults(
        measurement As SingleMeasurement,
        waves As IEnumerable(Of MeasurementItem),
        configuration As IParametrizeAVirtualMeasurement) _
        As List(Of MeasurementItem)

            Dim stopwatch As Stopwatch = New Stopwatch()
            Dim resultList As List(Of MeasurementItem) = New List(Of MeasurementItem)()

            For Each algorithmFactory In configuration.ParametrizedAlgorithms
                stopwatch.Start()
                ' Passing the growing resultList lets later algorithms build on earlier results;
                ' this algorithm's own results are appended only after MakeResults returns.
                Dim calculatedResults = algorithmFactory.MakeResults(measurement, resultList, waves)
                stopwatch.Stop()
                resultList.AddRange(calculatedResults)
                Log.Trace("Calculation Time for Algorithm {0} is {1} ms", algorithmFactory.Algorithm.GetType().Name, stopwatch.ElapsedMilliseconds)
                stopwatch.Reset()

            Next
            Return resultList
        End Function

    End Class


End Namespace
