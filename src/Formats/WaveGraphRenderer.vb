' Turns a WaveData into lists of pixel-space points for the part of the wave inside the viewport's
' time window. Both public render methods turn the viewport's MinTime and MaxTime into sample
' indices and pass them to the private RenderData, which first checks the scale factors.
' RenderDataLoop then splits the index range into one task per processor. Each task renders its
' slice with its own WaveRenderDataLoop and files the result under its start index in a
' synchronized SortedList. Once every task finishes within 2.5 seconds, the slices are joined in
' index order and two marker points for the viewport corners are appended.
Imports System.Windows
Imports Obdedex.LogWrapper
Imports Obdedex.MeasurementFramework.Formats
Imports Obdedex.MeasurementFramework.Common
Imports Obdedex.MeasurementFramework.Measurement
Imports System.Collections.Generic
Imports Obdedex.MeasurementFramework.Util
Imports System.Collections.ObjectModel
Imports System.Threading

Namespace Obdedex.MeasurementFramework.Formats
    Public Class WaveGraphRenderer

        Inherits Rendering.GraphRenderer(Of Values.WaveData)

#Region " Attributes "

        ''' <summary>
        ''' One shared logger serves all instances and also the shared worker method
        ''' StartRenderTask.
        ''' </summary>
        Private Shared ReadOnly Log As New LogWrapper.Logger("Obdedex.MeasurementFramework.Formats.WaveGraphRenderer")

#End Region

#Region " Public Constructor "

        ''' <summary>
        ''' The Constructor for a new Wave Graph Renderer.
        ''' </summary>
        ''' <param name="viewPort">The viewport must be synchronized with our viewwindow size.</param>
        Public Sub New(ByVal viewPort As Global.Obdedex.MeasurementFramework.Formats.ViewGroupData)
            ' The base class keeps the viewport, whose MinTime, MaxTime, MinValue and MaxValue
            ' drive the index range and the corner markers below.
            MyBase.New(viewPort)
        End Sub

#End Region

#Region " Protected Methods "

        ''' <summary>
        ''' A point is valid only when both coordinates are finite numbers;
        ''' PointConnectionIntersectsViewWindow uses this as its first filter.
        ''' </summary>
        Friend Shared Function IsValidPoint(ByVal p As Point) As Boolean
            If (Double.IsNaN(p.X) = True OrElse Double.IsNaN(p.Y) = True _
                    OrElse Double.IsInfinity(p.X) = True OrElse Double.IsInfinity(p.Y) = True) Then

                Return False
            Else
                Return True
            End If
        End Function

#End Region

#Region " Public Methods "

        ''' <summary>
        ''' Calculates the pixelY of the 0 point.
        ''' </summary>
        ''' <returns>pixelY</returns>
        ''' <remarks></remarks>
        Public Function ZeroLineInPixelUnit() As Double

            ' Maps the measurement value 0 through the base Y scaling, so the result moves with
            ' the viewport's value range.
            Return GetYPixelSpace(0)
        End Function

        ''' <summary>
        ''' Bounds are inclusive on both ends against RenderFactors.ScreenSize; infinite coordinates
        ''' fail the range checks, so only NaN needs a separate test.
        ''' </summary>
        Public Function IsInViewWindow(ByVal pointInPixelSpace As Point) As Boolean
            If (Double.IsNaN(pointInPixelSpace.X) OrElse Double.IsNaN(pointInPixelSpace.Y)) Then
                Return False
            End If

            If (pointInPixelSpace.X < 0 OrElse pointInPixelSpace.X > Me.RenderFactors.ScreenSize.Width) Then
                Return False
            End If

            If (pointInPixelSpace.Y < 0 OrElse pointInPixelSpace.Y > Me.RenderFactors.ScreenSize.Height) Then
                Return False
            End If

            Return True
        End Function

        ''' <summary>
        ''' Calculates the pixelX of the cursor point.
        ''' </summary>
        ''' <param name="waveCursor">cursor position in measurement tics</param>
        ''' <returns>pixelX</returns>
        ''' <remarks></remarks>
        Public Overloads Function GetXPixelSpace(ByVal waveCursor As Long, ByVal waveStartTime As Double, ByVal waveSampleInterval As Double) As Double

            ' Converts a sample index to time: cursor 100, interval 0.01 and start 2.0 give 3.0,
            ' which the base overload then maps to a pixel column.
            Dim cursorInMeasurementUnit As Double = waveCursor * waveSampleInterval + waveStartTime

            Return GetXPixelSpace(cursorInMeasurementUnit)

        End Function

        ''' <summary>
        ''' Renders the visible part of the wave with a step width that depends on the number of points.
        ''' </summary>
        ''' <param name="renderTargetSize"></param>
        ''' <param name="wave"></param>
        ''' <param name="renderOnlyPreview"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function RenderPreviewData(ByVal renderTargetSize As Size, ByVal wave As Values.WaveData, ByVal renderOnlyPreview As Boolean) As ListOfPointsCollection
            MyBase.RenderData(renderTargetSize, wave)

            If wave Is Nothing Then
                Throw New ArgumentNullException("wave")
            End If

            Dim indexCalculator As New Formats.Rendering.ROI.RoiValuesCalculator.WaveIndexCalculator(wave)

            Dim startIndex As Integer = indexCalculator.CalculateStartIndex(ViewPort.MinTime)
            Dim stopIndex As Integer = indexCalculator.CalculateStopIndex(ViewPort.MaxTime)

            ' Im folgenden rechne ich die Anzahl der darzustellenden Punkte in die Schrittweite
            ' beim Rendern um. Ist die Schrittweite klein genug, dann entfällt die Darstellung,
            ' sofern nicht nur PreviewData gerendert werden soll.

            Dim stepCounter As Double = (stopIndex - startIndex) / (Me.Size.Width - 1)
            ' The step is samples per pixel column, times three. For example, indices 0 to 30000
            ' on a width of 201 give 30000/200 = 150, and then 450.
            stepCounter *= 3

            ' When a full render is expected, the preview is dropped if the step is 150 or less,
            ' that is at most about 50 samples per pixel column. Example: 10000 samples on width
            ' 201 gives 150, so an empty collection is returned.
            If Not renderOnlyPreview AndAlso stepCounter <= 150 Then

                Log.Trace(String.Format("RenderPreviewData skipped. StepCounter is {0}", stepCounter))
                Return New ListOfPointsCollection
            End If

            ' NaN comes from 0/0 with a width of 1 and an empty range; infinity comes from a width
            ' of 1 with a non-empty range. Zero, negative and fractional steps up to 1 become 1,
            ' so every sample is visited.
            If (Double.IsNaN(stepCounter) OrElse Double.IsInfinity(stepCounter) OrElse stepCounter <= 1) Then
                stepCounter = 1
            End If


            Log.Trace(String.Format("RenderPreviewData called for {0}x{1} pixel with a wave with {2} points.", _
                                     renderTargetSize.Width, renderTargetSize.Height, wave.Wave.Count))

            ' The fractional step is truncated, so 450.7 renders every 450th sample.
            Return RenderData(wave, startIndex, stopIndex, CInt(Math.Floor(stepCounter)))
        End Function

        Public Overrides Function RenderData(ByVal renderTargetSize As Size, ByVal wave As Values.WaveData) As ListOfPointsCollection

            MyBase.RenderData(renderTargetSize, wave)

            If wave Is Nothing Then
                Throw New ArgumentNullException("wave")
            End If

            Dim workingWave As New Values.WaveData(wave.Wave, wave.StartTime, wave.SampleInterval)
            Dim indexCalculator As New Formats.Rendering.ROI.RoiValuesCalculator.WaveIndexCalculator(workingWave)

            Dim startIndex As Integer = indexCalculator.CalculateStartIndex(ViewPort.MinTime)
            Dim stopIndex As Integer = indexCalculator.CalculateStopIndex(ViewPort.MaxTime)

            ' Reversed indices are only logged, and rendering continues with them unchanged.
            If startIndex > stopIndex Then
                Log.Log(LogLevel.Warn, "StartIndex is greater than StopIndex.")
            End If

            Log.Trace(String.Format("RenderData called for {0}x{1} pixel with a wave with {2} points.", _
                         renderTargetSize.Width, renderTargetSize.Height, workingWave.Wave.Count))

            ' A step of 1 renders every sample in the visible range.
            Return RenderData(workingWave, startIndex, stopIndex, 1)
        End Function

        Private Overloads Function RenderData(ByVal wave As Values.WaveData, ByVal startIndex As Integer, ByVal stopIndex As Integer, ByVal stepCounter As Integer) As ListOfPointsCollection

            ' Abbruchbedingungen prüfen
            If (PathFigureCollectionWouldBeEmpty() OrElse wave.Wave.Count = 0) Then
                ' Zero scale factors or an empty wave return a collection with no data and no
                ' corner markers.
                Return New ListOfPointsCollection()
            End If

            Dim listOfPointsCollection As ListOfPointsCollection = RenderDataLoop(wave, startIndex, stopIndex, stepCounter)

            ' The corner markers are added after the data, so they are the last two entries
            ' whenever this point is reached, even after a timeout or error left the data empty.
            AddRationAndDimensionPoints(listOfPointsCollection)

            Return listOfPointsCollection
        End Function

        Private Function RenderDataLoop(ByVal wave As Values.WaveData, ByVal startIndex As Integer, ByVal stopIndex As Integer, ByVal stepCounter As Integer) As ListOfPointsCollection
            Dim listOfPointsCollection As New ListOfPointsCollection

            Try
                ' Keys are the tasks' local start indices, so Values come back in wave order
                ' whatever order the tasks finish in.
                Dim dataLoopList As New SortedList()

                ' If the wait times out, the caller gets an empty collection, and tasks still
                ' running add only to this discarded list. A faulted task makes WaitAll throw,
                ' which the Catch logs, again giving an empty result.
                If Task.WaitAll(CreateTasks(wave, startIndex, stopIndex, stepCounter, dataLoopList), 2500) Then
                    listOfPointsCollection = CopyCollectionsIntoOne(dataLoopList)
                Else
                    Log.Warn("Timeout in RenderDataLoop.")
                End If
            Catch ex As Exception
                Log.Log(LogLevel.Error, "Exception during rendering in DataLoop", ex)
            End Try

            Return listOfPointsCollection
        End Function

        Private Function CreateTasks(wave As Values.WaveData, startIndex As Integer, stopIndex As Integer, stepCounter As Integer, list As SortedList) As Task()
            Dim threadSafeList As SortedList = SortedList.Synchronized(list)

            Dim threadCount As Integer = Environment.ProcessorCount
            ' The range is split evenly across processors, with CType rounding the quotient. For
            ' example, 0 to 1000 on 8 processors gives 125 per task.
            Dim indexWidth As Integer = CType((stopIndex - startIndex) / threadCount, Integer)

            ' Slices under 50 samples are not worth splitting, so one task covers everything. Its
            ' stop is clamped to the global stop, so the width of 1 has no effect.
            If indexWidth < 50 Then
                indexWidth = 1
                threadCount = 1
            End If

            Dim tasks As Task() = New Task(threadCount - 1) {}

            For taskIndex = 0 To threadCount - 1
                ' Slices are contiguous: each task's stop equals the next task's start, and start
                ' indices differ by indexWidth, so the SortedList keys stay distinct.
                Dim localStartIndex As Integer = startIndex + indexWidth * taskIndex
                Dim localStopIndex As Integer = GetLocalStopIndex(stopIndex, threadCount, indexWidth, taskIndex, localStartIndex)

                tasks(taskIndex) = GetAndStartTask(wave, localStartIndex, localStopIndex, stepCounter, threadSafeList)
            Next

            Return tasks
        End Function

        Private Shared Function GetLocalStopIndex(globalStopIndex As Integer, threadCount As Integer, indexWidth As Integer, taskIndex As Integer, ByVal localStartIndex As Integer) As Integer
            Dim localStopIndex As Integer = localStartIndex + indexWidth

            ' The last task absorbs any rounding remainder. For example, 0 to 1003 on 8 processors
            ' gives a width of 125, so the last task runs from 875 to 1003.
            If taskIndex = threadCount - 1 OrElse localStopIndex >= globalStopIndex Then
                localStopIndex = globalStopIndex
            End If

            Return localStopIndex
        End Function

        Private Function GetAndStartTask(wave As Values.WaveData, localStartIndex As Integer, localStopIndex As Integer, stepCounter As Integer, threadSafeList As SortedList) As Task
            ' Each task gets its own WaveRenderDataLoop, while all tasks share the same wave and
            ' this renderer.
            Dim renderer As New WaveRenderDataLoop(wave, Me)

            Dim parameter = New StartRenderTaskObject() With {
                .Renderer = renderer,
                .LocalStartIndex = localStartIndex,
                .LocalStopIndex = localStopIndex,
                .StepCounter = stepCounter,
                .ThreadSafeList = threadSafeList
            }

            SynchronizationContext.SetSynchronizationContext(UIDispatcherLocator.SynchronizationContext)

            ' The state object is the only argument StartNew passes to the worker. Tasks run on
            ' the below-normal priority scheduler and cannot be cancelled, so the WaitAll timeout
            ' is the only limit.
            Dim renderTask As Task = Task.Factory.StartNew(AddressOf StartRenderTask, parameter, CancellationToken.None, TaskCreationOptions.None, PriorityScheduler.BelowNormal)

            Log.Debug(String.Format("New render task created (from {0} to {1}, step {2}", localStartIndex, localStopIndex, stepCounter))

            Return renderTask
        End Function

        ''' <summary>
        ''' Runs on a worker thread. Rethrowing leaves the task faulted, so the failure reaches
        ''' WaitAll in RenderDataLoop.
        ''' </summary>
        Private Shared Sub StartRenderTask(s As Object)
            Try
                Dim parameter = CType(s, StartRenderTaskObject)
                Dim offlineData As ListOfPointsCollection

                offlineData = parameter.Renderer.Render(New RenderIndices(parameter.LocalStartIndex, parameter.LocalStopIndex, parameter.StepCounter))

                Log.Debug(String.Format("New render task finished (from {0} to {1}, step {2}", parameter.LocalStartIndex, parameter.LocalStopIndex, parameter.StepCounter))

                parameter.ThreadSafeList.Add(parameter.LocalStartIndex, offlineData)
            Catch ex As Exception
                Log.Warn("Exception in Rendering Task catched and rethrown.", ex)
                Throw
            End Try
        End Sub

        ''' <summary>
        ''' Flattens the per-task point lists in ascending start-index order into one collection.
        ''' </summary>
        Private Shared Function CopyCollectionsIntoOne(sortedList As SortedList) As ListOfPointsCollection
            Dim offLineDataCollectionList As New ListOfPointsCollection

            For Each offLineDataCollection As ListOfPointsCollection In sortedList.Values
                For Each pointList In offLineDataCollection

                    offLineDataCollectionList.Add(pointList)
                Next
            Next

            Return offLineDataCollectionList
        End Function

        Private Function PathFigureCollectionWouldBeEmpty() As Boolean
            ' A zero scale on either axis would collapse every point onto one line or column, so
            ' rendering is skipped.
            If (Me.RenderFactors.PixelXPerTime = 0 OrElse Me.RenderFactors.PixelYPerDisplayUnit = 0) Then
                Return True
            End If

            Return False
        End Function

        ''' <summary>
        ''' Adds two single-point lists: the pixel position of (MinTime, MinValue) and that of
        ''' (MaxTime, MaxValue).
        ''' </summary>
        Private Sub AddRationAndDimensionPoints(pathCollection As ListOfPointsCollection)
            Dim minPoint As New System.Windows.Point(GetXPixelSpace(ViewPort.MinTime),
                                                     GetYPixelSpace(ViewPort.MinValue))
            Dim maxPoint As New System.Windows.Point(GetXPixelSpace(ViewPort.MaxTime),
                                                    GetYPixelSpace(ViewPort.MaxValue))

            Dim minCollection As New Collection(Of System.Windows.Point) From {
                minPoint
            }

            Dim maxCollection As New Collection(Of System.Windows.Point) From {
                maxPoint
            }

            pathCollection.Add(minCollection)
            pathCollection.Add(maxCollection)
        End Sub

        ''' <summary>
        ''' Checks if Point p1 and p2 lies in the ViewWindow. One of them is enguf.
        ''' </summary>
        ''' <param name="p1"></param>
        ''' <param name="p2"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Function PointConnectionIntersectsViewWindow(ByVal p1 As System.Windows.Point, ByVal p2 As System.Windows.Point) As Boolean
            ' Pairs with a NaN or infinite coordinate never count as intersecting.
            If (IsValidPoint(p1) = False OrElse IsValidPoint(p2) = False) Then
                Return False
            End If

            ' False is returned only when both points lie beyond the same edge of MyBase.Size. All
            ' other pairs count as intersecting, including pairs outside on different sides.
            If (p1.X > MyBase.Size.Width AndAlso p2.X > MyBase.Size.Width) Then
                Return False
            End If
            If (p1.X < 0 AndAlso p2.X < 0) Then
                Return False
            End If
            If (p1.Y < 0 AndAlso p2.Y < 0) Then
                Return False
            End If
            If (p1.Y > MyBase.Size.Height AndAlso p2.Y > MyBase.Size.Height) Then
                Return False
            End If

            Return True
        End Function

#End Region

        ''' <summary>
        ''' Bundles one task's inputs into the single state object that StartRenderTask receives.
        ''' </summary>
        Private Class StartRenderTaskObject
            Property Renderer As WaveRenderDataLoop
            Property LocalStartIndex As Integer
            Property LocalStopIndex As Integer
            Property StepCounter As Integer
            Property ThreadSafeList As SortedList
        End Class

    End Class
End Namespace
