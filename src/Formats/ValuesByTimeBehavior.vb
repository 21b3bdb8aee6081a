' Follows the mouse over an attached element and publishes the time under the pointer and the
' measurement values at that time through bindable dependency properties. FormattedInputItems is
' the input graph data. On each mouse move over a visible element, the behavior asks that data to
' map the pointer position to a time, then to look up the values for that time, and writes the
' results to Time and ValueByTimeItems. Changing the input, hidden visibility or missing input all
' reset both outputs to an empty list and Nothing.
Imports System.Windows
Imports System.Windows.Interactivity

Imports Obdedex.MeasurementFramework.Device
Imports Obdedex.MeasurementFramework.Types
Imports Obdedex.MeasurementFramework.Measurement
Imports Obdedex.MeasurementFramework.Values
Imports Obdedex.MeasurementFramework.Units

Namespace Obdedex.MeasurementFramework.Formats
    Public Class ValuesByTimeBehavior
        Inherits Behavior(Of UIElement)

#Region "static callbacks"

        ''' <summary>
        ''' Output that holds the values found at the pointer's time. Reset sets it to an empty list
        ''' rather than Nothing.
        ''' </summary>
        Public Shared ReadOnly ValueByTimeItemsProperty As DependencyProperty =
            DependencyProperty.Register("ValueByTimeItems",
                                        GetType(IEnumerable(Of MeasurementItem)),
                                        GetType(ValuesByTimeBehavior),
                                        New FrameworkPropertyMetadata())

        ''' <summary>
        ''' Output that holds the pointer's time wrapped as a measurement item, or Nothing after
        ''' Reset.
        ''' </summary>
        Public Shared ReadOnly TimeProperty As DependencyProperty =
            DependencyProperty.Register("Time",
                                        GetType(MeasurementItem),
                                        GetType(ValuesByTimeBehavior),
                                        New FrameworkPropertyMetadata())

        ''' <summary>
        ''' Input graph data used for lookups. Its change callback clears both outputs so that
        ''' values from the previous data are not left showing.
        ''' </summary>
        Public Shared ReadOnly FormattedInputItemsProperty As DependencyProperty =
            DependencyProperty.Register("FormattedInputItems",
                                        GetType(FormattedMeasurementItemCollectionForGraphRepresentation),
                                        GetType(ValuesByTimeBehavior),
                                        New FrameworkPropertyMetadata(AddressOf FormattedInputItemsPropertyChanged))

#End Region

#Region "properties"

        Public Property ValueByTimeItems As IEnumerable(Of MeasurementItem)
            Get
                Return GetValue(ValueByTimeItemsProperty)
            End Get
            Set(ByVal value As IEnumerable(Of MeasurementItem))
                SetValue(ValueByTimeItemsProperty, value)
            End Set
        End Property

        Public Property Time As MeasurementItem
            Get
                Return GetValue(TimeProperty)
            End Get
            Set(ByVal value As MeasurementItem)
                SetValue(TimeProperty, value)
            End Set
        End Property

        Public Property FormattedInputItems As FormattedMeasurementItemCollectionForGraphRepresentation
            Get
                Return GetValue(FormattedInputItemsProperty)
            End Get
            Set(ByVal value As FormattedMeasurementItemCollectionForGraphRepresentation)
                SetValue(FormattedInputItemsProperty, value)
            End Set
        End Property

#End Region

        Private _element As UIElement

        ''' <summary>
        ''' Starts in the cleared state, so bindings see an empty list and no time before any mouse
        ''' movement.
        ''' </summary>
        Public Sub New()
            Reset()
        End Sub

        ''' <summary>
        ''' Keeps its own reference so that OnDetaching can remove the same handler. An element
        ''' without IInputElement causes ValuesByTimeBehaviorException to be thrown before the
        ''' handler is added.
        ''' </summary>
        Protected Overrides Sub OnAttached()
            _element = AssociatedObject

            Dim hasInputElementInterface = _element.GetType().GetInterfaces().Contains(GetType(IInputElement))
            If hasInputElementInterface = False Then
                Throw New ValuesByTimeBehaviorException("Attached UIElement has to implement 'System.Windows.IInputElement'.")
            End If

            AddHandler _element.MouseMove, AddressOf OnMouseMove
        End Sub

        ''' <summary>
        ''' Removes the mouse handler and drops the reference; it does nothing when no element is
        ''' held.
        ''' </summary>
        Protected Overrides Sub OnDetaching()
            If _element IsNot Nothing Then
                RemoveHandler _element.MouseMove, AddressOf OnMouseMove
                _element = Nothing
            End If
        End Sub

        Private Sub OnMouseMove(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs)
            ' Both the effective IsVisible state and the element's own Visibility setting must
            ' allow display; otherwise the outputs are cleared instead of updated.
            If _element.IsVisible And _element.Visibility = Visibility.Visible Then
                SetOutputItems(e.GetPosition(_element))
            Else
                Reset()
            End If
        End Sub

        Private Shared Sub FormattedInputItemsPropertyChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
            Dim behavior = CType(d, ValuesByTimeBehavior)
            behavior.Reset()
        End Sub

        Private Sub Reset()
            ValueByTimeItems = New List(Of MeasurementItem)()
            Time = Nothing
        End Sub

        Private Sub SetOutputItems(ByVal point As Point)
            If FormattedInputItems IsNot Nothing Then
                ' The point is relative to the attached element. Time is set first, and then the
                ' values are looked up for that same time.
                Dim currentTime = FormattedInputItems.GetTimeByPointInViewPort(point)
                SetTime(currentTime)

                Dim outputItems = FormattedInputItems.GetValuesByTime(currentTime)
                ValueByTimeItems = outputItems
            Else
                Reset()
            End If
        End Sub

        Private Sub SetTime(ByVal currentTime As Double)
            ' For example, a pointer at time 2.5 gives a value of 2.5 in seconds, tagged as a time
            ' point with the empty sensor type and the empty device's type.
            Dim valueOfTime = New ValueOfDouble(currentTime, 3, StandardUnits.Second)
            Dim itemIdentifierTripleOfTime = New MeasurementItemIdentifierTriple(StandardItemTypes.TimePoint, StandardSensorTypes.EmptySensor, MeasurementDevice.Empty().DeviceType)
            Dim timeItem = New MeasurementItem(valueOfTime, itemIdentifierTripleOfTime)
            Time = timeItem
        End Sub

    End Class

    ''' <summary>
    ''' Thrown by OnAttached when the associated element does not implement IInputElement.
    ''' </summary>
    <Serializable>
    Public Class ValuesByTimeBehaviorException
        Inherits Exception

        Public Sub New()
        End Sub

        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub

        Public Sub New(ByVal message As String, ByVal innerException As Exception)
            MyBase.New(message, innerException)
        End Sub

        ''' <summary>
        ''' Serialization constructor that lets this Serializable exception be rebuilt from
        ''' serialized data.
        ''' </summary>
        Protected Sub New(ByVal serializationInfo As System.Runtime.Serialization.SerializationInfo, ByVal streamingContext As System.Runtime.Serialization.StreamingContext)
            MyBase.New(serializationInfo, streamingContext)
        End Sub

    End Class

End Namespace
