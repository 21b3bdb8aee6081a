' Attaches to a scroll viewer model and, while IsEnabled is True, keeps a RoiAdorner on it whose
' properties are two-way bound to this behavior's dependency properties. The region's measurement
' item collections and IsRoiPortSet therefore come from the adorner, while Template and the two
' shading brushes go from the behavior to the adorner. When the adorner raises RoiPortWasReset,
' the start time, end time and duration are read again from TimeItems, and the optional
' ChangedCallback runs. Three commands let the view clear the region, set it from two points, or
' copy its values to the clipboard. Turning IsEnabled off or disposing the behavior detaches the
' adorner and clears any region it still holds.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Interactivity
Imports System.Windows.Media
Imports Obdedex.LogWrapper
Imports Obdedex.MeasurementFramework.Common
Imports Obdedex.MeasurementFramework.Measurement
Imports Obdedex.MeasurementFramework.Types
Imports Obdedex.MeasurementFramework.Units
Imports Obdedex.MeasurementFramework.Values

Namespace Obdedex.MeasurementFramework.Formats

    ' RoiBehavior routes the 'Copy Roi' and 'Set Roi' commands of a ScrollViewer to the
    ' adorner and allways shows the half transparent shading where no Roi is set yet.
    ' ROI == Region of Interest
    '
    Public Class RoiBehavior
        Inherits Behavior(Of ScrollViewerViewModel)
        Implements IDisposable

        ''' <summary>
        ''' One shared logger for all instances; the only error it records here is a failed
        ''' clipboard copy.
        ''' </summary>
        Private Shared ReadOnly Log As Logger = New Logger("RoiBehavior")

        ''' <summary>
        ''' Set in OnAttached from AssociatedObject; until then it is Nothing, and
        ''' OnIsEnabledChanged uses that to skip attaching.
        ''' </summary>
        Private _scrollViewer As ScrollViewerViewModel
        ''' <summary>
        ''' Exists only while IsEnabled is True and the behavior is attached; every command handler
        ''' checks it for Nothing before use.
        ''' </summary>
        Private _adorner As RoiAdorner
        Private ReadOnly _clearRoiCommand As RelayCommand
        Private ReadOnly _copyRoiValuesToClipboardCommand As RelayCommand
        Private ReadOnly _setRoiCommand As RelayCommand(Of Tuple(Of Point, Point))
        Private _disposedValue As Boolean
        ''' <summary>
        ''' Optional listener run after each region reset; Dispose sets it to Nothing so it is not
        ''' called again.
        ''' </summary>
        Private _changedCallback As Action

        'Properties that are shadowed from the RoiAdorner
        '------------------------------------------------
        Public Shared ReadOnly IsEnabledProperty As DependencyProperty =
            DependencyProperty.Register(
                "IsEnabled",
                GetType(Boolean),
                GetType(RoiBehavior),
                New UIPropertyMetadata(False, New PropertyChangedCallback(AddressOf OnIsEnabledChanged)))

        ''' <summary>
        ''' Holds no value of its own until set; AddBindings pushes it into the adorner's
        ''' TemplateProperty.
        ''' </summary>
        Public Shared ReadOnly TemplateProperty As DependencyProperty =
            DependencyProperty.Register(
                "Template",
                GetType(ControlTemplate),
                GetType(RoiBehavior),
                New UIPropertyMetadata(Nothing))

        ''' <summary>
        ''' Reflects the adorner's state through the two-way binding; the private CLR setter keeps
        ''' outside code from writing it through the property.
        ''' </summary>
        Public Shared ReadOnly IsRoiPortSetProperty As DependencyProperty =
            DependencyProperty.Register(
                "IsRoiPortSet",
                GetType(Boolean),
                GetType(RoiBehavior),
                New UIPropertyMetadata(False))

        ''' <summary>
        ''' The collection that HandleTimeItemsChanged searches for the start, stop and duration
        ''' items.
        ''' </summary>
        Public Shared ReadOnly TimeItemsProperty As DependencyProperty =
            DependencyProperty.Register(
                "TimeItems",
                GetType(ReadOnlyObservableCollection(Of FormattedMeasurementItemForStringRepresentation)),
                GetType(RoiBehavior),
                New UIPropertyMetadata(Nothing))

        Public Shared ReadOnly IntegralItemsProperty As DependencyProperty =
            DependencyProperty.Register(
                "IntegralItems",
                GetType(ReadOnlyObservableCollection(Of FormattedMeasurementItemForStringRepresentation)),
                GetType(RoiBehavior),
                New UIPropertyMetadata(Nothing))

        Public Shared ReadOnly AverageItemsProperty As DependencyProperty =
            DependencyProperty.Register(
                "AverageItems",
                GetType(ReadOnlyObservableCollection(Of FormattedMeasurementItemForStringRepresentation)),
                GetType(RoiBehavior),
                New UIPropertyMetadata(Nothing))

        Public Shared ReadOnly ValueItemsMinTimeProperty As DependencyProperty =
            DependencyProperty.Register(
                "ValueItemsMinTime",
                GetType(ReadOnlyObservableCollection(Of FormattedMeasurementItemForStringRepresentation)),
                GetType(RoiBehavior),
                New UIPropertyMetadata(Nothing))

        Public Shared ReadOnly ValueItemsMaxTimeProperty As DependencyProperty =
            DependencyProperty.Register(
                "ValueItemsMaxTime",
                GetType(ReadOnlyObservableCollection(Of FormattedMeasurementItemForStringRepresentation)),
                GetType(RoiBehavior),
                New UIPropertyMetadata(Nothing))

        Public Shared ReadOnly ValueMaxItemsProperty As DependencyProperty =
            DependencyProperty.Register(
                "ValueMaxItems",
                GetType(ReadOnlyObservableCollection(Of FormattedMeasurementItemForStringRepresentation)),
                GetType(RoiBehavior),
                New UIPropertyMetadata(Nothing))

        Public Shared ReadOnly ValueMinItemsProperty As DependencyProperty =
            DependencyProperty.Register(
                "ValueMinItems",
                GetType(ReadOnlyObservableCollection(Of FormattedMeasurementItemForStringRepresentation)),
                GetType(RoiBehavior),
                New UIPropertyMetadata(Nothing))

        Public Shared ReadOnly PulseItemsProperty As DependencyProperty =
            DependencyProperty.Register(
                "PulseItems",
                GetType(ReadOnlyObservableCollection(Of FormattedMeasurementItemForStringRepresentation)),
                GetType(RoiBehavior),
                New UIPropertyMetadata(Nothing))

        Public Shared ReadOnly AveragePeakItemsProperty As DependencyProperty =
            DependencyProperty.Register(
                "AveragePeakItems",
                GetType(ReadOnlyObservableCollection(Of FormattedMeasurementItemForStringRepresentation)),
                GetType(RoiBehavior),
                New UIPropertyMetadata(Nothing))

        Public Shared ReadOnly AverageKvPeakItemsProperty As DependencyProperty =
            DependencyProperty.Register(
                "AverageKvPeakItems",
                GetType(ReadOnlyObservableCollection(Of FormattedMeasurementItemForStringRepresentation)),
                GetType(RoiBehavior),
                New UIPropertyMetadata(Nothing))

        ''' <summary>
        ''' The default black brush at alpha 70 of 255, about 27 percent opacity, is darker than the
        ''' InTimeBrush default at 40, about 16 percent. This makes the area outside the region
        ''' stand out more than the in-time band.
        ''' </summary>
        Public Shared ReadOnly OutOfRoiBrushProperty As DependencyProperty =
            DependencyProperty.Register(
                "OutOfRoiBrush",
                GetType(Brush),
                GetType(RoiBehavior),
                New UIPropertyMetadata(New SolidColorBrush(New Color With {.A = 70, .R = 0, .G = 0, .B = 0})))

        Public Shared ReadOnly InTimeBrushProperty As DependencyProperty =
            DependencyProperty.Register(
                "InTimeBrush",
                GetType(Brush),
                GetType(RoiBehavior),
                New UIPropertyMetadata(New SolidColorBrush(New Color With {.A = 40, .R = 0, .G = 0, .B = 0})))

        'Additional properties
        '---------------------
        Public Shared ReadOnly RoiStartTimePropertyKey As DependencyPropertyKey =
            DependencyProperty.RegisterReadOnly(
                "RoiStartTime",
                GetType(Double),
                GetType(RoiBehavior),
                New UIPropertyMetadata(0R))

        ''' <summary>
        ''' Public read-only handle for bindings; writes must go through RoiStartTimePropertyKey,
        ''' which the private setter uses.
        ''' </summary>
        Public Shared ReadOnly RoiStartTimeProperty As DependencyProperty =
            RoiStartTimePropertyKey.DependencyProperty

        Public Shared ReadOnly RoiEndTimePropertyKey As DependencyPropertyKey =
            DependencyProperty.RegisterReadOnly(
                "RoiEndTime",
                GetType(Double),
                GetType(RoiBehavior),
                New UIPropertyMetadata(0R))

        Public Shared ReadOnly RoiEndTimeProperty As DependencyProperty =
            RoiEndTimePropertyKey.DependencyProperty

        ''' <summary>
        ''' The default item is built once, when the shared fields are first initialised, so its
        ''' text uses the culture that is current at that moment.
        ''' </summary>
        Public Shared ReadOnly RoiDurationPropertyKey As DependencyPropertyKey =
            DependencyProperty.RegisterReadOnly(
                "RoiDuration",
                GetType(FormattedMeasurementItemForStringRepresentation),
                GetType(RoiBehavior),
                New UIPropertyMetadata(GetZeroDurationTimeItem()))

        Public Shared ReadOnly RoiDurationProperty As DependencyProperty =
            RoiDurationPropertyKey.DependencyProperty

#Region "Public properties"

        Public Property IsEnabled As Boolean
            Get
                Return GetValue(IsEnabledProperty)
            End Get
            Set
                SetValue(IsEnabledProperty, value)
            End Set
        End Property

        Public Property RoiEndTime As Double
            Get
                Return GetValue(RoiEndTimeProperty)
            End Get
            Private Set(value As Double)
                SetValue(RoiEndTimePropertyKey, value)
            End Set
        End Property

        Public Property RoiStartTime As Double
            Get
                Return GetValue(RoiStartTimeProperty)
            End Get
            Private Set(value As Double)
                SetValue(RoiStartTimePropertyKey, value)
            End Set
        End Property

        ''' <summary>
        ''' Unlike the other two time values, this setter is public, and it writes through the
        ''' read-only key.
        ''' </summary>
        Public Property RoiDuration As FormattedMeasurementItemForStringRepresentation
            Get
                Return GetValue(RoiDurationProperty)
            End Get
            Set
                SetValue(RoiDurationPropertyKey, value)
            End Set
        End Property

        Public Property Template As ControlTemplate
            Get
                Return GetValue(TemplateProperty)
            End Get
            Set
                SetValue(TemplateProperty, value)
            End Set
        End Property

        Public Property IsRoiPortSet As Boolean
            Get
                Return GetValue(IsRoiPortSetProperty)
            End Get
            Private Set
                SetValue(IsRoiPortSetProperty, value)
            End Set
        End Property

        Public Property OutOfRoiBrush As Brush
            Get
                Return GetValue(OutOfRoiBrushProperty)
            End Get
            Set
                SetValue(OutOfRoiBrushProperty, value)
            End Set
        End Property

        Public Property InTimeBrush As Brush
            Get
                Return GetValue(InTimeBrushProperty)
            End Get
            Set
                SetValue(InTimeBrushProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' Exposed without a CLR setter; in the code shown, values reach these collections only
        ''' through the two-way bindings that AddBindings makes to the adorner.
        ''' </summary>
        Public ReadOnly Property TimeItems As ReadOnlyObservableCollection(Of FormattedMeasurementItemForStringRepresentation)
            Get
                Return GetValue(TimeItemsProperty)
            End Get
        End Property

        Public ReadOnly Property IntegralItems As ReadOnlyObservableCollection(Of FormattedMeasurementItemForStringRepresentation)
            Get
                Return GetValue(IntegralItemsProperty)
            End Get
        End Property

        Public ReadOnly Property AverageItems As ReadOnlyObservableCollection(Of FormattedMeasurementItemForStringRepresentation)
            Get
                Return GetValue(AverageItemsProperty)
            End Get
        End Property

        Public ReadOnly Property ValueItemsMaxTime As ReadOnlyObservableCollection(Of FormattedMeasurementItemForStringRepresentation)
            Get
                Return GetValue(ValueItemsMaxTimeProperty)
            End Get
        End Property

        Public ReadOnly Property ValueItemsMinTime As ReadOnlyObservableCollection(Of FormattedMeasurementItemForStringRepresentation)
            Get
                Return GetValue(ValueItemsMinTimeProperty)
            End Get
        End Property

        Public ReadOnly Property ValueMaxItems As ReadOnlyObservableCollection(Of FormattedMeasurementItemForStringRepresentation)
            Get
                Return GetValue(ValueMaxItemsProperty)
            End Get
        End Property

        Public ReadOnly Property ValueMinItems As ReadOnlyObservableCollection(Of FormattedMeasurementItemForStringRepresentation)
            Get
                Return GetValue(ValueMinItemsProperty)
            End Get
        End Property

        Public ReadOnly Property AveragePeakItems As ReadOnlyObservableCollection(Of FormattedMeasurementItemForStringRepresentation)
            Get
                Return GetValue(AveragePeakItemsProperty)
            End Get
        End Property

        Public ReadOnly Property AverageKvPeakItems As ReadOnlyObservableCollection(Of FormattedMeasurementItemForStringRepresentation)
            Get
                Return GetValue(AverageKvPeakItemsProperty)
            End Get
        End Property

        Public ReadOnly Property PulseItems As ReadOnlyObservableCollection(Of FormattedMeasurementItemForStringRepresentation)
            Get
                Return GetValue(PulseItemsProperty)
            End Get
        End Property

        ' Clears the current displayed Roi
        Public ReadOnly Property ClearRoiCommand As RelayCommand
            Get
                Return _clearRoiCommand
            End Get
        End Property

        ' Copies the current dislayed Roi values to to Clipboard
        Public ReadOnly Property CopyRoiValuesToClipboardCommand As RelayCommand
            Get
                Return _copyRoiValuesToClipboardCommand
            End Get
        End Property

        ' Set a Roi in the current displaied Waves
        Public ReadOnly Property SetRoiCommand As RelayCommand(Of Tuple(Of Point, Point))
            Get
                Return _setRoiCommand
            End Get
        End Property

        ' Will be called if the underlaying Scroll shows new data.
        Public WriteOnly Property ChangedCallback As Action
            Set(value As Action)
                _changedCallback = value
            End Set
        End Property

#End Region

        ''' <summary>
        ''' WPF calls this once the behavior is attached to its ScrollViewerViewModel. It stores the
        ''' target, then creates or removes the adorner according to the IsEnabled value at that
        ''' point.
        ''' </summary>
        Protected Overrides Sub OnAttached()
            MyBase.OnAttached()
            _scrollViewer = AssociatedObject
            ' This step is needed because a change to IsEnabled before attaching was ignored by
            ' OnIsEnabledChanged.
            HandleIsEnabled()
        End Sub

        ''' <summary>
        ''' Property-changed callback for IsEnabled. Before OnAttached has run there is no scroll
        ''' viewer to adorn, so the change is left for OnAttached to apply.
        ''' </summary>
        Private Shared Sub OnIsEnabledChanged(sender As DependencyObject, e As DependencyPropertyChangedEventArgs)
            Dim behavior As RoiBehavior = CType(sender, RoiBehavior)

            If behavior._scrollViewer IsNot Nothing Then
                behavior.HandleIsEnabled()
            End If
        End Sub

        ''' <summary>
        ''' Recomputes the three derived values from TimeItems. An empty or missing collection
        ''' resets them to zero seconds and the formatted zero duration, so a cleared region shows 0
        ''' rather than stale times.
        ''' </summary>
        Private Sub HandleTimeItemsChanged()

            If Not TimeItems Is Nothing AndAlso TimeItems.Count > 0 Then
                RoiStartTime = GetTime(StandardItemTypes.StartTime)
                RoiEndTime = GetTime(StandardItemTypes.StopTime)
                RoiDuration = GetDurationTime(StandardItemTypes.Duration)
            Else
                RoiEndTime = 0
                RoiStartTime = 0
                RoiDuration = GetZeroDurationTimeItem()
            End If
        End Sub

        ''' <summary>
        ''' Returns the raw data of the one time item whose item type matches. With zero matches or
        ''' more than one, it returns 0; for example, two StartTime items give 0, not either value.
        ''' </summary>
        Private Function GetTime(itemType As ItemType) As Double

            ' The query is deferred, so it is evaluated once by Count and again by First.
            Dim matchingItems As IEnumerable(Of FormattedMeasurementItemForStringRepresentation) =
                From i In TimeItems Where i.Item.IdentifierTriple.ItemType.Equals(itemType)

            If matchingItems.Count = 1 Then
                Return matchingItems.First.Item.Result.Data
            End If

            Return 0
        End Function

        ''' <summary>
        ''' Works like GetTime but returns the whole formatted item, so the displayed duration keeps
        ''' its unit and formatting. A missing or ambiguous match falls back to the formatted zero
        ''' duration.
        ''' </summary>
        Private Function GetDurationTime(itemType As ItemType) As FormattedMeasurementItemForStringRepresentation

            Dim matchingItems As IEnumerable(Of FormattedMeasurementItemForStringRepresentation) =
                From i In TimeItems Where i.Item.IdentifierTriple.ItemType.Equals(itemType)

            If matchingItems.Count = 1 Then
                Return matchingItems.First
            End If

            Return GetZeroDurationTimeItem()
        End Function

        ''' <summary>
        ''' Builds a zero-second Duration item with the empty sensor and device types. It is
        ''' formatted through the standard format registered for that item, using the current
        ''' culture. It is used both as the RoiDuration default and as the reset value.
        ''' </summary>
        Private Shared Function GetZeroDurationTimeItem() As FormattedMeasurementItemForStringRepresentation
            Dim identifierTriple As New MeasurementItemIdentifierTriple(
                    StandardItemTypes.Duration, StandardSensorTypes.EmptySensor, StandardDeviceTypes.Empty)

            Dim item As New MeasurementItem(New ValueOfDouble(0, 3, StandardUnits.Second), identifierTriple)

            Return StandardFormatFactory.StandardFormats(item).FormatToStringRepresentation(item, CultureInfo.CurrentCulture)
        End Function

        ''' <summary>
        ''' Called on attach and on every IsEnabled change. Enabling always constructs a fresh
        ''' adorner, and disabling removes it along with any region it holds.
        ''' </summary>
        Private Sub HandleIsEnabled()

            If IsEnabled Then
                AttachAdorner()
            Else
                DetachAdorner()
            End If
        End Sub

        ''' <summary>
        ''' Does nothing when no adorner exists, so repeated disables and Dispose after a disable
        ''' are harmless.
        ''' </summary>
        Private Sub DetachAdorner()

            If _adorner IsNot Nothing Then

                ' A region that is still set is cleared while the adorner is still attached and
                ' its reset handler is still connected.
                If _adorner.RoiLogic.IsRoiPortSet Then
                    _adorner.RoiLogic.ClearRoi()
                End If

                _adorner.Detach()
                _adorner.Dispose()

                ' Dropping the reference returns the behavior to the state in which every command
                ' handler returns at once.
                RemoveHandler _adorner.RoiPortWasReset, AddressOf OnRoiPortWasReSet
                _adorner = Nothing
            End If
        End Sub

        ''' <summary>
        ''' The adorner is created on the current scroll viewer, so OnAttached must have run first.
        ''' The bindings are made before the reset handler is connected.
        ''' </summary>
        Private Sub AttachAdorner()

            _adorner = New RoiAdorner(_scrollViewer)
            AddBindings()

            AddHandler _adorner.RoiPortWasReset, AddressOf OnRoiPortWasReSet
        End Sub

        ''' <summary>
        ''' Handler for the adorner's reset event. It refreshes the start, end and duration values
        ''' before notifying the external callback, so the callback sees updated values.
        ''' </summary>
        Private Sub OnRoiPortWasReSet(sender As Object, e As EventArgs)
            HandleTimeItemsChanged()

            If _changedCallback IsNot Nothing Then
                _changedCallback()
            End If
        End Sub

        ''' <summary>
        ''' Connects each behavior property to the adorner property of the same name. The new
        ''' adorner thus takes Template and the brushes from the behavior, and the behavior takes
        ''' the region's state and items from the adorner.
        ''' </summary>
        Private Sub AddBindings()
            AddBinding(TemplateProperty, RoiAdorner.TemplateProperty)
            AddBinding(IsRoiPortSetProperty, RoiAdorner.IsRoiPortSetProperty)

            AddBinding(TimeItemsProperty, RoiAdorner.TimeItemsProperty)
            AddBinding(IntegralItemsProperty, RoiAdorner.IntegralItemsProperty)
            AddBinding(AverageItemsProperty, RoiAdorner.AverageItemsProperty)
            AddBinding(InTimeBrushProperty, RoiAdorner.InTimeBrushProperty)
            AddBinding(OutOfRoiBrushProperty, RoiAdorner.OutOfRoiBrushProperty)

            AddBinding(ValueItemsMaxTimeProperty, RoiAdorner.ValueItemsMaxTimeProperty)
            AddBinding(ValueItemsMinTimeProperty, RoiAdorner.ValueItemsMinTimeProperty)
            AddBinding(ValueMaxItemsProperty, RoiAdorner.ValueMaxItemsProperty)
            AddBinding(ValueMinItemsProperty, RoiAdorner.ValueMinItemsProperty)

            AddBinding(AveragePeakItemsProperty, RoiAdorner.AveragePeakItemsProperty)
            AddBinding(AverageKvPeakItemsProperty, RoiAdorner.AverageKvPeakItemsProperty)
            AddBinding(PulseItemsProperty, RoiAdorner.PulseItemsProperty)
        End Sub

        ''' <summary>
        ''' Puts the binding on the adorner (the target) with this behavior as source, using the
        ''' DependencyProperty itself as the path. With TwoWay mode, a change on either side is
        ''' copied to the other.
        ''' </summary>
        Private Sub AddBinding(sourceProperty As DependencyProperty, targetProperty As DependencyProperty)

            Dim b As New Binding With {
                .Source = Me,
                .Path = New PropertyPath(sourceProperty),
                .Mode = BindingMode.TwoWay
            }

            BindingOperations.SetBinding(_adorner, targetProperty, b)
        End Sub

        ''' <summary>
        ''' The commands are created here, before any XAML can bind to them, and their fields are
        ''' ReadOnly, so the command objects never change during the behavior's lifetime.
        ''' </summary>
        Public Sub New()
            _clearRoiCommand = New RelayCommand(AddressOf OnClearRoi)
            _copyRoiValuesToClipboardCommand = New RelayCommand(AddressOf OnCopyRoiValuesToClipboardCommand)
            _setRoiCommand = New RelayCommand(Of Tuple(Of Point, Point))(AddressOf OnSetRoi)
        End Sub

        ''' <summary>
        ''' The two points are passed to the ROI logic as two successive clicks, Item1 first and
        ''' then Item2. Nothing happens unless IsEnabled is True, since _adorner is Nothing
        ''' otherwise.
        ''' </summary>
        Private Sub OnSetRoi(tuple As Tuple(Of Point, Point))
            If _adorner Is Nothing Then Return
            _adorner.RoiLogic.MouseClick(tuple.Item1)
            _adorner.RoiLogic.MouseClick(tuple.Item2)
        End Sub

        ''' <summary>
        ''' The same applies: this does nothing unless an adorner is attached.
        ''' </summary>
        Private Sub OnClearRoi()
            If _adorner Is Nothing Then Return
            _adorner.RoiLogic.ClearRoi()
        End Sub

        ''' <summary>
        ''' Builds the clipboard text from the currently rendered wave items and this behavior. Any
        ''' exception while building the text or writing it to the clipboard is logged and
        ''' swallowed, so a busy clipboard does not crash the view. Nothing happens when no waves
        ''' are rendered.
        ''' </summary>
        Private Sub OnCopyRoiValuesToClipboardCommand()

            If _scrollViewer.RenderedWaves IsNot Nothing Then
                Try
                    Clipboard.SetDataObject(RoiClipboardContentBuilder.Build(_scrollViewer.RenderedWaves.Items, Me).ToString())
                Catch ex As Exception
                    Log.Error("Clipboard failed", ex)
                End Try
            End If
        End Sub

        ''' <summary>
        ''' Managed cleanup runs only once and only when called with disposing True. It drops the
        ''' callback before detaching the adorner, so the region clear made during detach does not
        ''' reach the external listener. A call with disposing False only sets the disposed flag.
        ''' </summary>
        Protected Overridable Sub Dispose(disposing As Boolean)

            If Not _disposedValue Then

                If disposing Then
                    _changedCallback = Nothing
                    DetachAdorner()
                End If
            End If

            _disposedValue = True
        End Sub

        ''' <summary>
        ''' Standard IDisposable entry point; later calls find the flag set and do no further
        ''' cleanup.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

    End Class

End Namespace
