' Computes and publishes the values shown for a region of interest on measured waves. Results go
' into ten observable collections, one per kind of value, which callers read through read-only
' views. RoiWindow must be assigned before Update is called. Update then writes start, stop and
' duration synchronously from the window. It also builds a fresh set of calculators, each bound to
' its own target collection, and starts them on a new asynchronous runner, asking any runner still
' running to cancel. ClearAllValues empties every collection, and Dispose disposes them.
Imports System.Collections.ObjectModel
Imports System.Globalization
Imports Obdedex.MeasurementFramework.Common
Imports Obdedex.MeasurementFramework.Formats.ColorFormats
Imports Obdedex.MeasurementFramework.Formats.LineFormats
Imports Obdedex.MeasurementFramework.Measurement
Imports Obdedex.MeasurementFramework.Types
Imports Obdedex.MeasurementFramework.Units
Imports Obdedex.MeasurementFramework.Values

Namespace Obdedex.MeasurementFramework.Formats.Rendering.ROI.RoiValuesCalculator
    Friend Class RoiValuesCalculator
        Implements IDisposable

#Region "Member Var"

#Region "ROI Window"
        Private _roiWindow As RoiPort
        ''' <summary>
        ''' The setter sets this even when the assigned window is Nothing, so Update then passes its
        ''' first check. It only returns early later because RoiWindowHasValues is false.
        ''' </summary>
        Private _roiWindowWasSet As Boolean
#End Region

#Region "Value items"

        ''' <summary>
        ''' Only the time collection is filled inside this class; the other nine are passed to the
        ''' calculators created in GetRoiAlgorithmCalculators.
        ''' </summary>
        Private ReadOnly _formattedTimeItems As New ObservableFormattedMeasurementItemCollection
        Private ReadOnly _formattedIntegralItems As New ObservableFormattedMeasurementItemCollection
        Private ReadOnly _formattedAverageItems As New ObservableFormattedMeasurementItemCollection
        Private ReadOnly _formattedMinTimeItems As New ObservableFormattedMeasurementItemCollection
        Private ReadOnly _formattedMaxTimeItems As New ObservableFormattedMeasurementItemCollection
        Private ReadOnly _formattedMinValueItems As New ObservableFormattedMeasurementItemCollection
        Private ReadOnly _formattedMaxValueItems As New ObservableFormattedMeasurementItemCollection
        Private ReadOnly _formattedAvgPeakItems As New ObservableFormattedMeasurementItemCollection
        Private ReadOnly _formattedAvgKvPeakItems As New ObservableFormattedMeasurementItemCollection
        Private ReadOnly _formattedPulseItems As New ObservableFormattedMeasurementItemCollection

#End Region

        ''' <summary>
        ''' Holds the most recently started runner only; earlier runners are no longer referenced
        ''' after Update replaces them.
        ''' </summary>
        Private _asyncRunner As RoiAsyncRunner
        Private _isDisposed As Boolean

#End Region

        Private ReadOnly _roiAlgorithmCalculatorBuilder As New RoiAlgorithmCalculatorBuilder

#Region "Properties"

        ''' <summary>
        ''' Every get wraps the same underlying collection in a new read-only view, so callers see
        ''' later changes but cannot modify it; two gets return different view objects.
        ''' </summary>
        Public ReadOnly Property TimeItems As ReadOnlyObservableCollection(Of FormattedMeasurementItemForStringRepresentation)
            Get
                Return New ReadOnlyObservableCollection(Of FormattedMeasurementItemForStringRepresentation)(_formattedTimeItems)
            End Get
        End Property

        Public ReadOnly Property IntegralItems As ReadOnlyObservableCollection(Of FormattedMeasurementItemForStringRepresentation)
            Get
                Return New ReadOnlyObservableCollection(Of FormattedMeasurementItemForStringRepresentation)(_formattedIntegralItems)
            End Get
        End Property

        Public ReadOnly Property AverageItems As ReadOnlyObservableCollection(Of FormattedMeasurementItemForStringRepresentation)
            Get
                Return New ReadOnlyObservableCollection(Of FormattedMeasurementItemForStringRepresentation)(_formattedAverageItems)
            End Get
        End Property

        Public ReadOnly Property ValueItemsMinTime As ReadOnlyObservableCollection(Of FormattedMeasurementItemForStringRepresentation)
            Get
                Return New ReadOnlyObservableCollection(Of FormattedMeasurementItemForStringRepresentation)(_formattedMinTimeItems)
            End Get
        End Property

        Public ReadOnly Property ValueItemsMaxTime As ReadOnlyObservableCollection(Of FormattedMeasurementItemForStringRepresentation)
            Get
                Return New ReadOnlyObservableCollection(Of FormattedMeasurementItemForStringRepresentation)(_formattedMaxTimeItems)
            End Get
        End Property

        Public ReadOnly Property ValueMaxItems As ReadOnlyObservableCollection(Of FormattedMeasurementItemForStringRepresentation)
            Get
                Return New ReadOnlyObservableCollection(Of FormattedMeasurementItemForStringRepresentation)(_formattedMaxValueItems)
            End Get
        End Property

        Public ReadOnly Property ValueMinItems As ReadOnlyObservableCollection(Of FormattedMeasurementItemForStringRepresentation)
            Get
                Return New ReadOnlyObservableCollection(Of FormattedMeasurementItemForStringRepresentation)(_formattedMinValueItems)
            End Get
        End Property

        Public ReadOnly Property AveragePeakItems As ReadOnlyObservableCollection(Of FormattedMeasurementItemForStringRepresentation)
            Get
                Return New ReadOnlyObservableCollection(Of FormattedMeasurementItemForStringRepresentation)(_formattedAvgPeakItems)
            End Get
        End Property

        Public ReadOnly Property AverageKvPeakItems As ReadOnlyObservableCollection(Of FormattedMeasurementItemForStringRepresentation)
            Get
                Return New ReadOnlyObservableCollection(Of FormattedMeasurementItemForStringRepresentation)(_formattedAvgKvPeakItems)
            End Get
        End Property

        Public ReadOnly Property PulseItems As ReadOnlyObservableCollection(Of FormattedMeasurementItemForStringRepresentation)
            Get
                Return New ReadOnlyObservableCollection(Of FormattedMeasurementItemForStringRepresentation)(_formattedPulseItems)
            End Get
        End Property

#End Region

#Region "ROI Window"
        Public Property RoiWindow As RoiPort
            Get
                Return _roiWindow
            End Get
            Set(value As RoiPort)
                _roiWindow = value
                _roiWindowWasSet = True
            End Set
        End Property
#End Region

#Region "Update"

        ''' <summary>
        ''' The window check comes before anything is cleared, so calling Update without a window
        ''' throws and leaves every collection as it was.
        ''' </summary>
        Public Sub Update(waves As FormattedMeasurementItemCollectionForGraphRepresentation,
                          measurement As SingleMeasurement)
            If Not _roiWindowWasSet Then
                Throw New RoiValuesCalculatorException("ROI Window is not set.")
            End If

            ' Only the time collection is emptied here. This keeps stale start, stop and duration
            ' from remaining when waves is Nothing or the window has no extent; the other
            ' collections keep their last values until their calculators or ClearAllValues change
            ' them.
            ResetItems(_formattedTimeItems)
            If waves Is Nothing OrElse Not _roiWindowWasSet OrElse Not RoiWindowHasValues() Then
                Return
            End If

            ' Time items depend only on the window, so they are filled before the asynchronous
            ' calculators start.
            UpdateTimeItems()
            UpdateHooks(waves, measurement)
        End Sub

        Private Sub UpdateHooks(waves As FormattedMeasurementItemCollectionForGraphRepresentation,
                                measurement As SingleMeasurement)
            ' Cancellation is only begun, and the new runner is created without waiting. An old
            ' and a new run can therefore be active at the same time.
            If _asyncRunner IsNot Nothing AndAlso _asyncRunner.IsRunning Then
                _asyncRunner.BeginCancel()
            End If

            ' Calculators are rebuilt on every Update, so no calculator instance is shared between
            ' two runs.
            Dim roiAlgorithmCalculators = GetRoiAlgorithmCalculators()
            _asyncRunner = New RoiAsyncRunner(roiAlgorithmCalculators, _roiWindow)
            _asyncRunner.RunAsync(waves, measurement)
        End Sub

        ''' <summary>
        ''' Each builder call receives the collection for its own kind of value, and the list keeps
        ''' that order: average, integral, value at begin, value at end, peak average, kV peak
        ''' average, max, min, pulse.
        ''' </summary>
        Private Function GetRoiAlgorithmCalculators() As List(Of RoiAlgorithmCalculator)
            Dim roiAlgorithmCalculators = New List(Of RoiAlgorithmCalculator)
            roiAlgorithmCalculators.AddRange(_roiAlgorithmCalculatorBuilder.GetAverageCalculators(_formattedAverageItems))
            roiAlgorithmCalculators.AddRange(_roiAlgorithmCalculatorBuilder.GetIntegralCalculators(_formattedIntegralItems))
            roiAlgorithmCalculators.AddRange(_roiAlgorithmCalculatorBuilder.GetValueAtBeginCalculators(_formattedMinTimeItems))
            roiAlgorithmCalculators.AddRange(_roiAlgorithmCalculatorBuilder.GetValueAtEndCalculators(_formattedMaxTimeItems))
            roiAlgorithmCalculators.AddRange(_roiAlgorithmCalculatorBuilder.GetPeakAverageCalculators(_formattedAvgPeakItems))
            roiAlgorithmCalculators.AddRange(_roiAlgorithmCalculatorBuilder.GetPeakKvAverageCalculators(_formattedAvgKvPeakItems))
            roiAlgorithmCalculators.AddRange(_roiAlgorithmCalculatorBuilder.GetValueMaxCalculators(_formattedMaxValueItems))
            roiAlgorithmCalculators.AddRange(_roiAlgorithmCalculatorBuilder.GetValueMinCalculators(_formattedMinValueItems))
            roiAlgorithmCalculators.AddRange(_roiAlgorithmCalculatorBuilder.GetPulseCalculators(_formattedPulseItems))
            Return roiAlgorithmCalculators
        End Function

        ''' <summary>
        ''' The window counts as having values when it exists, its values are set and it has a
        ''' nonzero extent in time or in value. For example, start 2.0 and end 2.0 with min 0.5 and
        ''' max 0.8 still count.
        ''' </summary>
        Private Function RoiWindowHasValues() As Boolean
            Return _roiWindow IsNot Nothing AndAlso _roiWindow.ValuesAreSet _
                AndAlso (_roiWindow.EndTime <> _roiWindow.StartTime _
                OrElse _roiWindow.NormalizedMaxValue <> _roiWindow.NormalizedMinValue)
        End Function

        Private Sub UpdateTimeItems()
            FormatItems(GetTimeItems(), _formattedTimeItems)
        End Sub

        ''' <summary>
        ''' For start 1.25 and end 3.75 this yields three items in seconds: StartTime 1.25, StopTime
        ''' 3.75 and Duration 2.5.
        ''' </summary>
        Private Function GetTimeItems() As MeasurementItemCollection
            Dim timeItems As MeasurementItemCollection = New MeasurementItemCollection

            Try
                timeItems.AddOrSet(GetTimeItem(StandardItemTypes.StartTime, _roiWindow.StartTime))
                timeItems.AddOrSet(GetTimeItem(StandardItemTypes.StopTime, _roiWindow.EndTime))
                timeItems.AddOrSet(GetTimeItem(StandardItemTypes.Duration, _roiWindow.EndTime - _roiWindow.StartTime))
            Catch e As Exception
                timeItems.Clear()
            End Try
            Return timeItems
        End Function

        Private Shared Sub FormatItems(measurementItems As MeasurementItemCollection,
                                       formattedItems As ObservableFormattedMeasurementItemCollection)
            ' All items are formatted before the target is touched. An exception from a format
            ' therefore leaves the previous contents in place.
            Dim formattedTimeMeasurementItems = New Collection(Of FormattedMeasurementItemForStringRepresentation)
            For Each measurementItem In measurementItems
                ' The format is looked up per item and applied with the current UI culture, so
                ' decimal separators follow the user's settings.
                Dim formattedMeasurementItem = StandardFormatFactory.StandardFormats(measurementItem).
                    FormatToStringRepresentation(measurementItem, CultureInfo.CurrentCulture)
                formattedTimeMeasurementItems.Add(formattedMeasurementItem)
            Next

            If formattedItems.Count <> 0 Then
                formattedItems.Clear()
            End If
            formattedItems.AddRange(formattedTimeMeasurementItems)
        End Sub

        ''' <summary>
        ''' Time items carry no sensor or device; they are identified only by their item type paired
        ''' with the empty sensor and device types.
        ''' </summary>
        Private Shared Function GetTimeItem(itemType As ItemType, time As Double) As MeasurementItem
            Dim timeValue = New ValueOfDouble(time, 3,
                                                                         StandardUnits.Second)
            Return New MeasurementItem(timeValue,
                                       New MeasurementItemIdentifierTriple _
                                           (itemType, StandardSensorTypes.EmptySensor, StandardDeviceTypes.Empty))
        End Function

#End Region

#Region "Dispose"

        ''' <summary>
        ''' Managed collections are disposed only on the explicit Dispose path, never from a
        ''' finalizer call with disposing False.
        ''' </summary>
        Protected Overridable Sub Dispose(disposing As Boolean)
            If Not _isDisposed Then
                If disposing Then
                    _formattedTimeItems.Dispose()
                    _formattedIntegralItems.Dispose()
                    _formattedAverageItems.Dispose()
                    _formattedMinTimeItems.Dispose()
                    _formattedMaxTimeItems.Dispose()
                    _formattedMinValueItems.Dispose()
                    _formattedMaxValueItems.Dispose()
                    _formattedAvgPeakItems.Dispose()
                    _formattedAvgKvPeakItems.Dispose()
                    _formattedPulseItems.Dispose()
                End If
            End If
            ' The flag is set outside the check, so a second Dispose call does nothing.
            _isDisposed = True
        End Sub


        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

#End Region

#Region "Reset"

        ''' <summary>
        ''' Unlike Update, which clears only the time items, this empties all ten collections,
        ''' including the results left by earlier asynchronous runs.
        ''' </summary>
        Public Sub ClearAllValues()
            ResetItems(_formattedTimeItems)
            ResetItems(_formattedAverageItems)
            ResetItems(_formattedAvgPeakItems)
            ResetItems(_formattedAvgKvPeakItems)
            ResetItems(_formattedIntegralItems)
            ResetItems(_formattedMaxTimeItems)
            ResetItems(_formattedMaxValueItems)
            ResetItems(_formattedMinTimeItems)
            ResetItems(_formattedMinValueItems)
            ResetItems(_formattedPulseItems)
        End Sub

        Private Shared Sub ResetItems(list As ObservableFormattedMeasurementItemCollection)
            If list.Count <> 0 Then
                list.Clear()
            End If
        End Sub

#End Region

    End Class
End Namespace
