' Turns a measurement item into a WPF Path that is redrawn when its data, view port or format
' changes. BeginRender stores the render target and asks the RenderManager to render. Each
' RenderingResultUpdated result becomes PathFigures, whose setter builds the geometry on a task
' and then builds the Path through Format.BuildPath on the UI scheduler, ending in SetGraph.
' SetGraph moves the mouse handlers from the old Path to the new one and raises PropertyChanged.
' RenderingStateChanged updates IsPreview and IsRendering and raises RenderingCanceled or
' RenderingFinished. Dispose detaches the subscriptions and replaces the item with an empty one.
Imports System.Globalization
Imports System.Threading
Imports System.Threading.Tasks
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports Obdedex.LogWrapper
Imports Obdedex.MeasurementFramework.Formats.Rendering
Imports Obdedex.MeasurementFramework.Measurement
Imports Obdedex.MeasurementFramework.Values
Imports Obdedex.MeasurementFramework.Obdedex.MeasurementFramework.Formats
Imports System.ComponentModel

Namespace Obdedex.MeasurementFramework.Formats

    ''' <summary>
    ''' This class represents a formatted MeasurementItem which can be represented as a graph.
    ''' </summary>
    Public Class FormattedMeasurementItemForGraphRepresentation
        Inherits FormattedMeasurementItem
        Implements IGraphRenderable

        ''' <summary>
        ''' Shared by all instances; it logs the disposed-object message in SetGraph and the
        ''' exceptions caught while building the Path.
        ''' </summary>
        Private Shared ReadOnly Log As Logger = New Logger("Obdedex.MeasurementFramework.Formats.FormattedMeasurementItemForGraphRepresentation")

        ''' <summary>
        ''' Occurs when Rendering was canceled.
        ''' </summary>
        Public Event RenderingCanceled As EventHandler(Of RenderingEventArgs)


        ''' <summary>
        ''' Occurs when Rendering is finished.
        ''' </summary>
        Public Event RenderingFinished As EventHandler(Of RenderingEventArgs)

        ''' <summary>
        ''' Gets the view port.
        ''' </summary>
        ''' <value>
        ''' The view port. It defines the zoom factor and the area of time
        ''' which values should be displayed in the graph.
        ''' </value>
        Public ReadOnly Property ViewPort() As IViewPort
            Get
                Return _viewPort
            End Get
        End Property

        ''' <summary>
        ''' Set once in the constructor. Its ViewPortChanged event starts a new render and its
        ''' GiveMeNumberOfTheoreticValuesInTimeFrame event gets a value count; Dispose unsubscribes
        ''' from both.
        ''' </summary>
        Private ReadOnly _viewPort As ViewGroupData

        ''' <summary>
        ''' The graph path used to draw the graph.
        ''' </summary>
        Public Const PropertyNameGraph As String = "Graph"

        ''' <summary>
        ''' Assigned only through SetGraph. After construction it holds an empty Path rather than
        ''' Nothing, because SetGraph replaces Nothing with GetEmptyPath.
        ''' </summary>
        Private _graph As Path

        ''' <summary>
        ''' Gets the graph as a Path object
        ''' </summary>
        Public Shadows ReadOnly Property Graph() As Path
            Get
                Return _graph
            End Get
        End Property

        ''' <summary>
        ''' Gets or sets the graph path used to draw the graph.
        ''' </summary>
        Private WriteOnly Property SetGraph() As Path
            Set(value As Path)

                ' A continuation from ReFormatPathFigures can still arrive after Dispose. It is
                ' dropped here, so a disposed instance gets no new Path and no new handlers.
                If Me._isDisposed Then
                    Log.Debug("(last rendering!) Tried to set Graph, but object is already disposed.")
                    Exit Property
                End If

                If value Is Nothing Then
                    value = FormattedMeasurementItemForGraphRepresentation.GetEmptyPath()
                End If

                ' Don't set the value if it was not changed
                If value Is _graph Then
                    Exit Property
                End If

                ' Some Path objects have null, others System.Windows.Media.Geometry.Empty - bug - we toke this into consideration in the following lines of code
                If NewGraphIsDifferent(value) Then
                    ' OnGraphChanged runs before _graph is replaced, so it still receives the
                    ' outgoing Path and can detach its handlers and clear its Data.
                    OnGraphChanged(_graph, value)
                    _graph = value
                    OnPropertyChanged(New PropertyChangedEventArgs(PropertyNameGraph))
                End If
            End Set
        End Property

        ''' <summary>
        ''' Both Nothing gives False, exactly one Nothing gives True, and otherwise the two
        ''' RenderedGeometry values are compared with Equals. SetGraph never passes Nothing here, so
        ''' the one-Nothing case arises only while _graph is still Nothing, at the first assignment.
        ''' </summary>
        Private Function NewGraphIsDifferent(value As Path) As Boolean
            Return (value IsNot Nothing OrElse _graph IsNot Nothing) _
                    AndAlso (value Is Nothing OrElse _graph Is Nothing OrElse Not NewValueIsEqual(value.RenderedGeometry, _graph.RenderedGeometry))
        End Function


        Public Const PropertyNameIsPreview As String = "IsPreview"
        ''' <summary>
        ''' Gets or sets a value indicating whether the graph holds a preview of the measurement (shall use preview quality render algorithm)
        ''' </summary>
        Public Property IsPreview() As Boolean
            Get
                Return _isPreview
            End Get
            Set(AValue As Boolean)
                ' Raises PropertyChanged on every assignment, even when the value has not changed.
                _isPreview = AValue
                OnPropertyChanged(New PropertyChangedEventArgs(PropertyNameIsPreview))
            End Set
        End Property

        Private _isPreview As Boolean

        ''' <summary>
        ''' Gets or sets the collection of graph figures to draw. This property is keeping the rendering result.
        ''' </summary>
        ''' <value>
        ''' The path figures.
        ''' </value>
        Public Const PropertyNamePathFigures As String = "PathFigures"
        ''' <summary>
        ''' Holds the latest render result. The setter ignores a value that NewValueIsEqual finds
        ''' equal to the current one. Otherwise it stores the value, starts the Path rebuild and
        ''' raises PropertyChanged; the Graph update follows later on the UI scheduler.
        ''' </summary>
        Public Property PathFigures() As ListOfPointsCollection
            Get
                Return _pathFigures
            End Get
            Private Set(value As ListOfPointsCollection)
                If NewValueIsEqual(value, _pathFigures) Then
                    Exit Property
                End If

                _pathFigures = value
                ReFormatPathFigures()
                OnPropertyChanged(New PropertyChangedEventArgs(PropertyNamePathFigures))
            End Set
        End Property

        ''' <summary>
        ''' Nothing equals only Nothing. A new value that is not Nothing decides through its own
        ''' Equals, so a new value compared against an old Nothing gives False.
        ''' </summary>
        Private Shared Function NewValueIsEqual(newValue As Object, oldValue As Object) As Boolean
            Return ((newValue Is Nothing AndAlso oldValue Is Nothing) _
                        OrElse (Not newValue Is Nothing AndAlso newValue.Equals(oldValue)))
        End Function
        Private _pathFigures As ListOfPointsCollection
        ''' <summary>
        ''' Set as the last step of Dispose, after SetGraph has installed the empty Path; SetGraph
        ''' checks it to drop late results.
        ''' </summary>
        Private _isDisposed As Boolean

        Public Const PropertyNameIsRendering As String = "IsRendering"
        Public Property IsRendering() As Boolean Implements IGraphRenderable.IsRendering
            Get
                Return _isRendering
            End Get
            Set(AValue As Boolean)
                ' Raises PropertyChanged on every assignment, even when the value has not changed.
                _isRendering = AValue
                OnPropertyChanged(New PropertyChangedEventArgs(PropertyNameIsRendering))
            End Set
        End Property

        Public Const PropertyNameVisibility As String = "Visibility"
        Public Property Visibility() As Visibility
            Get
                Return _isVisible
            End Get
            Set(AValue As Visibility)
                _isVisible = AValue
                ' Rebuilds the Path from the current PathFigures. Format.BuildPath receives this
                ' instance, so the rebuild happens with the new Visibility already stored.
                IsVisiblePropertyChanged()
                OnPropertyChanged(New PropertyChangedEventArgs(PropertyNameVisibility))
            End Set
        End Property

        Private Sub IsVisiblePropertyChanged()
            ReFormatPathFigures()
        End Sub

        Public Const PropertyNameIsMouseOver As String = "IsMouseOver"
        Public Property IsMouseOver() As Boolean
            Get
                Return _isMouseOver
            End Get
            Private Set(AValue As Boolean)
                _isMouseOver = AValue
                OnPropertyChanged(New PropertyChangedEventArgs(PropertyNameIsMouseOver))
            End Set
        End Property


        ''' <summary>
        ''' Written by BeginRender and by Friend code. The wave change handlers below start a render
        ''' only when it is not Nothing.
        ''' </summary>
        Public Property RenderTarget() As FrameworkElement Implements IGraphRenderable.RenderTarget
            Get
                Return _renderTarget
            End Get
            Friend Set(AValue As FrameworkElement)
                _renderTarget = AValue
            End Set
        End Property


        ''' <summary>
        ''' Created in the constructor with this instance and kept for its lifetime; Dispose aborts
        ''' its render tasks on every call.
        ''' </summary>
        Private ReadOnly _renderManager As RenderManager

        Public Sub New(format As Format,
                       item As MeasurementItem,
                       culture As CultureInfo,
                       viewComplete As ViewGroupData)
            ' The base constructor throws ArgumentNullException for a missing format, item or
            ' culture, stores the three values and subscribes to the format's PropertyChanged,
            ' which reaches the OnFormatPropertyChanged override below.
            MyBase.New(format, item, culture)
            If culture Is Nothing Then
                Throw New ArgumentNullException("culture")
            End If
            Me._viewPort = viewComplete

            AddHandler _viewPort.ViewPortChanged, AddressOf ViewPortViewPortChanged
            AddHandler _viewPort.GiveMeNumberOfTheoreticValuesInTimeFrame, AddressOf ViewPortGiveMeNumberOfValuesInTimeFrame

            ' Needs Item, which the base constructor has already set.
            AddEventHandlerForChangeOfWave()


            ' Runs before the RenderManager exists, so Graph is an empty Path from the start and
            ' the first OnGraphChanged attaches the mouse handlers to it.
            SetGraph = Nothing

            _renderManager = New RenderManager(Me)
            AddHandlerForRenderManager()

        End Sub

        Private Sub AddHandlerForRenderManager()
            AddHandler _renderManager.RenderingResultUpdated, AddressOf OnRenderingResultUpdated
            AddHandler _renderManager.RenderingStateChanged, AddressOf OnRenderingStateChanged
        End Sub

        Private Sub RemoveHandlerForRenderManager()
            RemoveHandler _renderManager.RenderingResultUpdated, AddressOf OnRenderingResultUpdated
            RemoveHandler _renderManager.RenderingStateChanged, AddressOf OnRenderingStateChanged
        End Sub

        ''' <summary>
        ''' Cancellation is handled first, then the flags are updated, then the finished event is
        ''' raised. A state that is both canceled and not rendering raises RenderingCanceled before
        ''' RenderingFinished.
        ''' </summary>
        Private Sub OnRenderingStateChanged(sender As Object, e As RenderManagerEventArgs)
            HandleWasCanceled(e)
            Me.IsPreview = e.IsPreviewRendering
            Me.IsRendering = e.IsRendering
            HandleRenderingFinished(e)
        End Sub

        Private Sub HandleRenderingFinished(e As RenderManagerEventArgs)
            ' Any state change that reports IsRendering as False counts as finished, whether or
            ' not it was canceled.
            If e.IsRendering = False Then
                RaiseEvent RenderingFinished(Me, New RenderingEventArgs(e.RenderingId))
            End If
        End Sub

        Private Sub HandleWasCanceled(e As RenderManagerEventArgs)
            If Not e.WasCanceled Then
                Return
            End If

            ' If rendering was canceled, make Graph invisible:
            PathFigures = New ListOfPointsCollection()

            ' Raised after PathFigures has been emptied; the empty Path itself arrives later, on
            ' the UI scheduler.
            RaiseEvent RenderingCanceled(Me, New RenderingEventArgs(e.RenderingId))
        End Sub

        ''' <summary>
        ''' Every result replaces PathFigures, which starts the Path rebuild unless the result
        ''' equals the current figures.
        ''' </summary>
        Private Sub OnRenderingResultUpdated(sender As Object, e As RenderManagerResultEventArgs)
            PathFigures = e.CurrentResult
        End Sub

        ''' <summary>
        ''' Builds the Path through UIDispatcherLocator.DispatchOrNot and casts it back. Its Data is
        ''' Geometry.Empty rather than Nothing.
        ''' </summary>
        Private Shared Function GetEmptyPath() As Path
            Return DirectCast(UIDispatcherLocator.DispatchOrNot(Function() New Path() With {.Data = System.Windows.Media.Geometry.Empty}), Path)
        End Function

        ''' <summary>
        ''' Subscribes to Item, to Item.Result and, only when the exact type of Result is
        ''' ValueOfWave, to its AlteredWave. This GetType comparison does not match a subclass of
        ''' ValueOfWave.
        ''' </summary>
        Private Sub AddEventHandlerForChangeOfWave()
            AddHandler Item.PropertyChanged, AddressOf MeasurementItemChanged
            AddHandler Item.Result.PropertyChanged, AddressOf MeasurementItemResultPropertyChanged
            If Item.Result.GetType() Is GetType(ValueOfWave) Then
                AddHandler DirectCast(Item.Result, ValueOfWave).AlteredWave.PropertyChanged, AddressOf MeasurementItemResultsAlteredWavePropertyChanged
            End If
        End Sub


        ''' <summary>
        ''' When Item reports a new Result, the subscriptions are removed and added again so they
        ''' follow the current Result. Removing first keeps Item.PropertyChanged from being
        ''' subscribed twice.
        ''' </summary>
        Private Sub MeasurementItemChanged(sender As Object, e As PropertyChangedEventArgs)
            If e.PropertyName = "Result" Then
                RemoveEventHandlerForChangeOfWave()
                AddEventHandlerForChangeOfWave()
            End If
        End Sub

        ''' <summary>
        ''' Detaches from the Item and Result held at the time of the call, so it must run before
        ''' Dispose replaces Item with an empty one.
        ''' </summary>
        Private Sub RemoveEventHandlerForChangeOfWave()
            If Item IsNot Nothing Then
                RemoveHandler Item.PropertyChanged, AddressOf MeasurementItemChanged
                RemoveHandler Item.Result.PropertyChanged, AddressOf MeasurementItemResultPropertyChanged
                If Item.Result IsNot Nothing AndAlso Item.Result.GetType() Is GetType(ValueOfWave) Then
                    RemoveHandler DirectCast(Item.Result, ValueOfWave).AlteredWave.PropertyChanged, AddressOf MeasurementItemResultsAlteredWavePropertyChanged
                End If
            End If
        End Sub

        ''' <summary>
        ''' A change to the altered wave's Wave starts a new render only once BeginRender has set a
        ''' render target.
        ''' </summary>
        Private Sub MeasurementItemResultsAlteredWavePropertyChanged(sender As Object, e As PropertyChangedEventArgs)
            If e.PropertyName = "Wave" AndAlso RenderTarget IsNot Nothing Then
                BeginRender(Me.RenderTarget)
            End If
        End Sub

        Private Sub MeasurementItemResultPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
            ' A new AlteredWave object needs its own subscription, so the handlers are rewired
            ' before the new render starts.
            If e.PropertyName = "AlteredWave" AndAlso RenderTarget IsNot Nothing Then
                RemoveEventHandlerForChangeOfWave()
                AddEventHandlerForChangeOfWave()
                BeginRender(Me.RenderTarget)
            End If
        End Sub

        Public Sub BeginRender(newRenderTarget As FrameworkElement)
            ' The target is stored so that later renders, started by view port or wave changes,
            ' reuse it.
            _renderTarget = newRenderTarget
            _renderManager.BeginRender()
        End Sub

        ''' <summary>
        ''' Returns a new MeasurementItem with the same IdentifierTriple, holding the value at the
        ''' given time. A wave is sampled with GetValueByTime and keeps its significant digits and
        ''' unit. A time interval yields its stop time in seconds only when the time lies strictly
        ''' between 0 and stopTime: with stopTime 5, time 2 gives 5 s, while time 0 or 5 gives an
        ''' empty value. Any other result type gives an empty value.
        ''' </summary>
        Public Function GetMeasurementValue(time As Double) As MeasurementItem
            Dim resultValue As ValueBase

            If Item.Result.GetType Is GetType(ValueOfWave) Then

                Dim valueOfWave = DirectCast(Item.Result, ValueOfWave)
                Dim value As Double = valueOfWave.GetValueByTime(time)
                resultValue = New ValueOfDouble(value, valueOfWave.SignificantDigits, valueOfWave.Unit)

            ElseIf Item.Result.GetType Is GetType(ValueOfTimeInterval) Then

                Dim valueOfTimeInterval = DirectCast(Item.Result, ValueOfTimeInterval)

                Dim stopTime As Double = valueOfTimeInterval.Data.StopTimeInSeconds
                If 0 < time And time < stopTime Then
                    resultValue = New ValueOfDouble(valueOfTimeInterval.Data.StopTimeInSeconds, valueOfTimeInterval.SignificantDigits, Units.StandardUnits.Second)
                Else
                    resultValue = ValueBase.Empty()
                End If
            Else
                resultValue = ValueBase.Empty()
            End If
            Return New MeasurementItem(resultValue, Item.IdentifierTriple)
        End Function

        ''' <summary>
        ''' Does nothing until both Format and PathFigures exist. The geometry is built by a task
        ''' from Task.Factory.StartNew. The continuation then builds the Path on
        ''' UIDispatcherLocator's scheduler and passes it to SetGraph.
        ''' </summary>
        Private Sub ReFormatPathFigures()

            If Me.Format Is Nothing OrElse PathFigures Is Nothing Then
                Exit Sub
            End If

            ' Installs the UI synchronization context on the calling thread when that thread has
            ' none.
            If SynchronizationContext.Current Is Nothing Then
                SynchronizationContext.SetSynchronizationContext(UIDispatcherLocator.SynchronizationContext)
            End If

            Dim pathGeometryTask = Task(Of Geometry).Factory.StartNew(
                Function() Me.Format.BuildPathGeometry(PathFigures)
            )

            ' The continuation runs whatever the outcome of the geometry task. Reading Result
            ' rethrows a failure from BuildPathGeometry, and the Catch below logs it instead of
            ' setting the graph.
            pathGeometryTask.ContinueWith(
                Sub(buildGeometryResult As Task(Of Geometry))
                    Try
                        Dim graph As Path = Me.Format.BuildPath(Me, buildGeometryResult.Result)

                        SetGraph = graph
                        Exit Sub
                    Catch ex As Exception
                        Log.Log(LogLevel.NONE, "Exception occured while setting the graph.", ex)
                    End Try
                End Sub,
                CancellationToken.None, TaskContinuationOptions.None, UIDispatcherLocator.SchedulerFromSynchronizationContext
            )
        End Sub

        ''' <summary>
        ''' A format change rebuilds the Path from the current PathFigures without starting a new
        ''' render.
        ''' </summary>
        Protected Overrides Sub OnFormatPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
            MyBase.OnFormatPropertyChanged(sender, e)
            ReFormatPathFigures()
        End Sub

        ''' <summary>
        ''' Answers the view port's query synchronously, through the callback the view port
        ''' supplies.
        ''' </summary>
        Private Sub ViewPortGiveMeNumberOfValuesInTimeFrame(sender As Object, e As NumberOfValuesInTimeFrameEventArgs)
            Dim nbOfValues As Integer = GetNbOfValues(e, Item.Result)
            e.Callback.Invoke(nbOfValues)
        End Sub

        ''' <summary>
        ''' Gives the number of samples the time frame spans: (MaxTime − MinTime) / SampleInterval,
        ''' capped at Integer.MaxValue. For example, 0 to 10 with an interval of 0.01 gives 1000.
        ''' CType rounds to the nearest integer with halves going to even, so 2.5 gives 2. TryCast
        ''' also accepts subclasses of ValueOfWave; any other value, including Nothing, gives
        ''' Integer.MaxValue.
        ''' </summary>
        Friend Shared Function GetNbOfValues(e As NumberOfValuesInTimeFrameEventArgs, value As ValueBase) As Integer
            Dim rslt As Double

            Dim waveValue = TryCast(value, Values.ValueOfWave)
            If waveValue IsNot Nothing Then

                rslt = (e.MaxTime - e.MinTime) / waveValue.Data.SampleInterval
                If rslt > Integer.MaxValue Then rslt = Integer.MaxValue
                Return CType(rslt, Integer)

            Else
                rslt = Integer.MaxValue
            End If

            Return CType(rslt, Integer)
        End Function

        Private Sub ViewPortViewPortChanged(sender As Object, e As EventArgs)
            ' Every view port change starts a new render into the last target given to
            ' BeginRender.
            BeginRender(Me.RenderTarget)
        End Sub

        Private Sub OnPathMouseEnterOrLeave(sender As Object, e As MouseEventArgs)
            ' One handler serves both MouseEnter and MouseLeave; it reads the current Graph's
            ' IsMouseOver instead of telling the two events apart.
            IsMouseOver = Me.Graph.IsMouseOver
        End Sub


        ''' <summary>
        ''' Moves the mouse handlers from the outgoing Path to the incoming one. The outgoing Path's
        ''' Data is cleared by a task on UIDispatcherLocator's scheduler, so the clearing happens
        ''' later.
        ''' </summary>
        Private Sub OnGraphChanged(oldValue As Path, newValue As Path)

            If oldValue IsNot Nothing Then
                RemoveHandlerGraphMouseEnterOrLeave(oldValue)
                ' Ursache Speicherleck
                Task.Factory.StartNew(Sub() oldValue.Data = Nothing,
                        CancellationToken.None, TaskCreationOptions.None, UIDispatcherLocator.SchedulerFromSynchronizationContext)
            End If
            If newValue IsNot Nothing Then
                AddHandler newValue.MouseEnter, AddressOf OnPathMouseEnterOrLeave
                AddHandler newValue.MouseLeave, AddressOf OnPathMouseEnterOrLeave
            End If
        End Sub


        ''' <summary>
        ''' Clears the Path's Data through the UI scheduler and removes both mouse handlers; Nothing
        ''' is ignored.
        ''' </summary>
        Private Sub RemoveHandlerGraphMouseEnterOrLeave(path As Path)
            If path IsNot Nothing Then
                ' Reason for memory leak:
                Task.Factory.StartNew(Sub() path.Data = Nothing,
                        CancellationToken.None, TaskCreationOptions.None, UIDispatcherLocator.SchedulerFromSynchronizationContext)

                RemoveHandler path.MouseEnter, AddressOf OnPathMouseEnterOrLeave
                RemoveHandler path.MouseLeave, AddressOf OnPathMouseEnterOrLeave
            End If
        End Sub

        ''' <summary>
        ''' The base Dispose runs first; it detaches from the format and replaces it with
        ''' Format.Empty. Render tasks are aborted on every call, but the subscriptions are removed
        ''' only on the first call with disposing True.
        ''' </summary>
        Protected Overrides Sub Dispose(disposing As Boolean)
            MyBase.Dispose(disposing)

            _renderManager.AbortRenderTasks()

            If Not _isDisposed Then
                If disposing Then
                    If _viewPort IsNot Nothing Then
                        RemoveHandler _viewPort.ViewPortChanged, AddressOf ViewPortViewPortChanged
                        RemoveHandler _viewPort.GiveMeNumberOfTheoreticValuesInTimeFrame,
                                      AddressOf ViewPortGiveMeNumberOfValuesInTimeFrame
                    End If
                    RemoveHandlerForRenderManager()
                    RemoveEventHandlerForChangeOfWave()
                    RemoveHandlerGraphMouseEnterOrLeave(Graph)
                End If
                ' Runs while _isDisposed is still False, so SetGraph really installs an empty Path
                ' and detaches the old one; results that arrive after the flag is set are dropped.
                SetGraph = Nothing
            End If

            ' Item is replaced only after RemoveEventHandlerForChangeOfWave has detached from the
            ' real item.
            Me.Item = MeasurementItem.Empty()
            Me._isDisposed = True
        End Sub


        Private _isRendering As Boolean


        ''' <summary>
        ''' Visibility of this Item (Not a render property, not generic for all Formats)
        ''' </summary>
        Private _isVisible As System.Windows.Visibility = System.Windows.Visibility.Visible

        Private _isMouseOver As Boolean = False
        Private _renderTarget As FrameworkElement
    End Class

End Namespace
