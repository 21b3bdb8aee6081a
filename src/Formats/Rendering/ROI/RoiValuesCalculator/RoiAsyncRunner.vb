Imports System.Globalization
Imports System.Threading
Imports Obdedex.LogWrapper
Imports Obdedex.MeasurementFramework.Formats.Rendering.ROI.RoiValuesCalculator
Imports Obdedex.MeasurementFramework.Measurement

Namespace Obdedex.MeasurementFramework.Formats
    ''' <summary>
    ''' Runs the ROI calculators once on a pool thread and shows their results. The waves are cut
    ''' to the ROI time range, every calculator makes its results in list order (each one sees the
    ''' results of the earlier ones), and the results are formatted with the standard formats. The
    ''' collections are filled on the thread that called RunAsync, through its synchronization
    ''' context (the UI thread); without one they are filled on the pool thread.
    ''' </summary>
    Public Class RoiAsyncRunner

        Private Shared ReadOnly Log As Logger = New Logger("RoiAsyncRunner")

        Private ReadOnly _calculators As List(Of RoiAlgorithmCalculator)
        Private ReadOnly _roiWindow As RoiPort
        Private ReadOnly _cancellation As New CancellationTokenSource()
        Private _isRunning As Integer

        Public Sub New(calculators As List(Of RoiAlgorithmCalculator), roiWindow As RoiPort)
            _calculators = calculators
            _roiWindow = roiWindow
        End Sub

        ''' <summary>
        ''' True from RunAsync until the results are shown or the run has ended cancelled.
        ''' </summary>
        Public ReadOnly Property IsRunning As Boolean
            Get
                Return Volatile.Read(_isRunning) <> 0
            End Get
        End Property

        ''' <summary>
        ''' Asks the run to stop. It stops before the next calculator and shows nothing, so an
        ''' older run never overwrites the results of a newer one.
        ''' </summary>
        Public Sub BeginCancel()
            _cancellation.Cancel()
        End Sub

        ''' <summary>
        ''' Starts the calculation and returns at once. The graph items are read here, on the
        ''' calling thread; the culture of the formatted results is the caller's current culture.
        ''' </summary>
        Public Sub RunAsync(waves As FormattedMeasurementItemCollectionForGraphRepresentation, measurement As SingleMeasurement)
            Dim token = _cancellation.Token
            Dim culture = CultureInfo.CurrentCulture
            Dim publishScheduler = If(SynchronizationContext.Current Is Nothing,
                                      TaskScheduler.Default,
                                      TaskScheduler.FromCurrentSynchronizationContext())
            Dim items = waves.Items.Select(Function(graphItem) graphItem.Item).ToList()

            Volatile.Write(_isRunning, 1)
            Task.Factory.StartNew(Function() Calculate(items, measurement, culture, token),
                                  token, TaskCreationOptions.None, TaskScheduler.Default).
                ContinueWith(Sub(calculation) Publish(calculation, token),
                             CancellationToken.None, TaskContinuationOptions.None, publishScheduler)
        End Sub

        ''' <summary>
        ''' Returns the formatted results per target collection, in the order the targets first
        ''' appear among the calculators. A calculator that fails is logged and adds nothing.
        ''' </summary>
        Private Function Calculate(items As IEnumerable(Of MeasurementItem), measurement As SingleMeasurement, culture As CultureInfo,
                                   token As CancellationToken) As List(Of Tuple(Of ObservableFormattedMeasurementItemCollection, List(Of FormattedMeasurementItemForStringRepresentation)))
            Dim cuttedWaves = items.Select(Function(item) New WaveMeasurementItemTimeRangeGate(item).
                                               GetConstrictedWaveItem(_roiWindow.StartTime, _roiWindow.EndTime)).ToList()
            Dim alreadyCalculatedResults As New List(Of MeasurementItem)
            Dim results As New List(Of Tuple(Of ObservableFormattedMeasurementItemCollection, List(Of FormattedMeasurementItemForStringRepresentation)))

            For Each calculator In _calculators
                token.ThrowIfCancellationRequested()

                Dim formattedItems = GetFormattedItemsOf(results, calculator.Target)
                Try
                    Dim calculatedResults = calculator.Factory.MakeResults(measurement, alreadyCalculatedResults, cuttedWaves)
                    alreadyCalculatedResults.AddRange(calculatedResults)

                    ' An algorithm may give no value at all (e.g. a pulse count without pulses);
                    ' such an item has nothing to show.
                    For Each resultItem In calculatedResults.Where(Function(i) i.Result IsNot Nothing)
                        formattedItems.Add(StandardFormatFactory.StandardFormats(resultItem).FormatToStringRepresentation(resultItem, culture))
                    Next
                Catch ex As Exception
                    Log.Error("ROI calculation failed", ex)
                End Try
            Next

            Return results
        End Function

        Private Shared Function GetFormattedItemsOf(results As List(Of Tuple(Of ObservableFormattedMeasurementItemCollection, List(Of FormattedMeasurementItemForStringRepresentation))),
                                                    target As ObservableFormattedMeasurementItemCollection) As List(Of FormattedMeasurementItemForStringRepresentation)
            Dim entry = results.FirstOrDefault(Function(r) r.Item1 Is target)
            If entry Is Nothing Then
                entry = Tuple.Create(target, New List(Of FormattedMeasurementItemForStringRepresentation))
                results.Add(entry)
            End If
            Return entry.Item2
        End Function

        ''' <summary>
        ''' Replaces the content of every target collection with its new results, unless the run
        ''' was cancelled or failed.
        ''' </summary>
        Private Sub Publish(calculation As Task(Of List(Of Tuple(Of ObservableFormattedMeasurementItemCollection, List(Of FormattedMeasurementItemForStringRepresentation)))),
                            token As CancellationToken)
            Try
                If calculation.IsFaulted Then
                    Log.Error("ROI calculation failed", calculation.Exception)
                ElseIf Not calculation.IsCanceled AndAlso Not token.IsCancellationRequested Then
                    For Each entry In calculation.Result
                        If entry.Item1.Count <> 0 Then
                            entry.Item1.Clear()
                        End If
                        entry.Item1.AddRange(entry.Item2)
                    Next
                End If
            Finally
                Volatile.Write(_isRunning, 0)
            End Try
        End Sub

    End Class
End Namespace
