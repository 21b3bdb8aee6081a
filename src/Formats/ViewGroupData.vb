Imports System.ComponentModel
Imports System.Linq
Imports Obdedex.MeasurementFramework.Units
Imports Obdedex.LogWrapper

Namespace Obdedex.MeasurementFramework.Formats
    ''' <summary>
    ''' Class stores informations about the part of a wave file
    ''' that is shown in a plot.
    ''' 
    ''' It also includes the facilities to zoom in (or out) the 
    ''' render area.
    ''' </summary>
    Public Class ViewGroupData
        Implements ICloneable
        Implements IGraphTransforms
        Implements IViewPort


        ''' <summary>
        ''' Handlers answer through the callback in the event arguments. Each handler reports one
        ''' count, and only the smallest count is kept.
        ''' </summary>
        Friend Event GiveMeNumberOfTheoreticValuesInTimeFrame(ByVal sender As Object, ByVal e As NumberOfValuesInTimeFrameEventArgs)
        ''' <summary>
        ''' Running minimum for one call of GetMinNumberOfTheoreticValuesInTimeFrame. It is only
        ''' meaningful between the reset and the return of that call.
        ''' </summary>
        Private _minNumberOfValuesInTimeFrame As Integer

        Public Event ViewPortChanged As EventHandler Implements IViewPort.ViewPortChanged

#Region "Properties"

        Private _handleNegativeValuesToo As Boolean

        Private _minValue As Double = Double.NaN
        Private _maxValue As Double = Double.NaN
        Private _minTime As Double = Double.NaN
        Private _maxTime As Double = Double.NaN

        Private _originalView As ViewGroupData = Nothing
        ''' <summary>
        ''' Built from _entireOriginalView by CreateOriginalView. Views created that way have no
        ''' original view of their own, so their value setters do not clamp.
        ''' </summary>
        Private _entireOriginalView As ViewGroupData

        Private _zoomFactorTime As Double = 1
        Private _zoomFactorValue As Double = 1
        Private ReadOnly _valueNormalizer As New ValueNormalizer(Me)

        ''' <summary>
        ''' Gets or sets the unit in which the values are contained.
        ''' </summary>
        Public Property Unit As AtomUnit = StandardUnits.Empty

        ''' <summary>
        ''' Gets the original view. It contains the original sizes of, e.g. a wave file.
        ''' </summary>
        Public ReadOnly Property OriginalView As ViewGroupData
            Get
                Return Me._originalView
            End Get
        End Property

        ''' <summary>
        ''' Gets the current time in which the zoom is focused.
        ''' </summary>
        Public ReadOnly Property MinTime As Double Implements IGraphTransforms.MinTime
            Get
                Return Me._minTime
            End Get
        End Property

        ''' <summary>
        ''' Gets the maximum time.
        ''' </summary>
        Public ReadOnly Property MaxTime As Double Implements IGraphTransforms.MaxTime
            Get
                Return Me._maxTime
            End Get
        End Property

        ''' <summary>
        ''' Gets the minimum value that is wish to be shown.
        ''' </summary>
        Public ReadOnly Property MinValue As Double Implements IGraphTransforms.MinValue
            Get
                Return Me._minValue
            End Get
        End Property

        ''' <summary>
        ''' Only the lower bound is enforced: a value below the original minimum is raised to it.
        ''' Without an original view the value is stored as given.
        ''' </summary>
        Private WriteOnly Property SetMinValue As Double
            Set(ByVal value As Double)
                If Me._originalView IsNot Nothing Then
                    If value < Me._originalView.MinValue Then
                        value = Me._originalView.MinValue
                    End If
                End If

                Me._minValue = value
            End Set
        End Property

        ''' <summary>
        ''' Gets the maximum value that is wished to be shown
        ''' </summary>
        Public ReadOnly Property MaxValue As Double Implements IGraphTransforms.MaxValue
            Get
                Return Me._maxValue
            End Get
        End Property

        ''' <summary>
        ''' Only the upper bound is enforced: a value above the original maximum is lowered to it.
        ''' Without an original view the value is stored as given.
        ''' </summary>
        Private WriteOnly Property SetMaxValue As Double
            Set(ByVal value As Double)
                If Me._originalView IsNot Nothing Then
                    If value > Me._originalView.MaxValue Then
                        value = Me._originalView.MaxValue
                    End If
                End If

                Me._maxValue = value
            End Set
        End Property

        ''' <summary>
        ''' Gets the normalized max value
        ''' </summary>
        Public ReadOnly Property NormalizedMaxValue As Integer Implements IGraphTransforms.NormalizedMaxValue
            Get
                ' Without an original view, a non-positive maximum maps to 0. With one, exactly 0
                ' maps to 0, and anything beyond the original maximum gets the fixed bound instead
                ' of being normalized.
                If Me._originalView Is Nothing Then
                    If Me.MaxValue <= 0 Then
                        Return 0
                    End If
                Else
                    If Me.MaxValue = 0 Then
                        Return 0
                    End If

                    If Me.MaxValue > Me._originalView.MaxValue Then
                        Return ValueNormalizer.NormalizedBound
                    End If
                End If

                Return Me._valueNormalizer.GetNormalizedValue(Me.MaxValue)
            End Get
        End Property

        ''' <summary>
        ''' Gets the normalized min value
        ''' </summary>
        Public ReadOnly Property NormalizedMinValue As Integer Implements IGraphTransforms.NormalizedMinValue
            Get
                ' Mirrors NormalizedMaxValue: a non-negative minimum without an original view, or
                ' exactly 0 with one, maps to 0. Below the original minimum gives the negative
                ' fixed bound.
                If Me._originalView Is Nothing Then
                    If Me.MinValue >= 0 Then
                        Return 0
                    End If
                Else
                    If Me.MinValue = 0 Then
                        Return 0
                    End If

                    If Me.MinValue < Me._originalView.MinValue Then
                        Return -ValueNormalizer.NormalizedBound
                    End If
                End If

                Return Me._valueNormalizer.GetNormalizedValue(Me.MinValue)
            End Get
        End Property

        ''' <summary>
        ''' Gets the duration of the part to be shown.
        ''' </summary>
        Public ReadOnly Property Duration As Double
            Get
                Return Me.MaxTime - Me.MinTime
            End Get
        End Property

        ''' <summary>
        ''' Gets the current zoom factor (for time).
        ''' </summary>
        Public ReadOnly Property ZoomFactorTime As Double
            Get
                Return Me._zoomFactorTime
            End Get
        End Property

        ''' <summary>
        ''' Gets the current zoom factor of values.
        ''' </summary>
        Public ReadOnly Property ZoomFactorValue As Double
            Get
                Return Me._zoomFactorValue
            End Get
        End Property

        ''' <summary>
        ''' Gets or sets a flag indicating if also negative values shall be handled.
        ''' </summary>
        Public Property HandleNegativeValuesToo As Boolean
            Get
                Return Me._handleNegativeValuesToo
            End Get
            Set(ByVal value As Boolean)
                'state changed
                If value <> Me._handleNegativeValuesToo Then
                    ' The flag must be stored before CreateOriginalView, which reads it. The reset
                    ' must come last because it copies from the new original view, sets both zoom
                    ' factors to 1 and raises ViewPortChanged.
                    Me._handleNegativeValuesToo = value

                    'recreate original view
                    Me._originalView = Me.CreateOriginalView()

                    'reset view
                    Me.ViewPortReset()
                End If
            End Set
        End Property

        ''' <summary>
        ''' The clone of _entireOriginalView has no original view, so assigning 0 to its minimum is
        ''' not clamped.
        ''' </summary>
        Private Function CreateOriginalView() As ViewGroupData
            If Me.HandleNegativeValuesToo Then
                'complete view
                Return DirectCast(Me._entireOriginalView.Clone(), ViewGroupData)
            Else
                'only positive part
                Dim result = DirectCast(Me._entireOriginalView.Clone(), ViewGroupData)
                ' The minimum becomes 0 whatever it was. For example, -5..10 becomes 0..10, and
                ' 2..10 also becomes 0..10.
                result.SetMinValue = 0.0#
                Return result
            End If
        End Function

#End Region

#Region "Constructors"

        ''' <summary>
        ''' Creates a new instance of this class.
        ''' </summary>
        ''' <param name="minTime">The real value time when to start.</param>
        ''' <param name="maxTime">The real time value when to stop.</param>
        ''' <param name="minValue">The minimum value to be shown.</param>
        ''' <param name="maxValue">The maximum value to be shown.</param>
        Public Sub New(ByVal minTime As Double, ByVal maxTime As Double, ByVal minValue As Double, ByVal maxValue As Double)
            ' The private constructor rejects NaN and infinity and orders both pairs. At this
            ' point no original view exists, so nothing is clamped.
            Me.New(minTime, maxTime, minValue, maxValue, True)

            ' This must run before _originalView is assigned, so the entire view holds the
            ' constructor range unclamped. ViewPortReset throws while _originalView is Nothing, so
            ' CreateOriginalView has to come first.
            Me._entireOriginalView = DirectCast(Clone(), ViewGroupData)

            'for both values it holds true:
            'set range and original range
            Me._originalView = Me.CreateOriginalView()

            'don't show only a part
            Me.ViewPortReset()
        End Sub

#End Region


#Region "Methods"

        ''' <summary>
        ''' Loops through listeners and asks them how many theoretic values are lying in the given timeRange.
        ''' Sets the result in _minNumberOfValuesInTimeFrame. Storing it in a private field is neccessary
        ''' as otherwise multi-threaded problems would arise.
        ''' </summary>
        Public Function GetMinNumberOfTheoreticValuesInTimeFrame(ByVal newMinTime As Double, ByVal newMaxTime As Double) As Integer
            ' Starts at Integer.MaxValue so any reported count replaces it. With no subscribed
            ' handler, Integer.MaxValue is returned.
            Me._minNumberOfValuesInTimeFrame = Integer.MaxValue
            ' Only counts reported through the callback before RaiseEvent returns are included in
            ' the result.
            RaiseEvent GiveMeNumberOfTheoreticValuesInTimeFrame(Me, New NumberOfValuesInTimeFrameEventArgs(newMinTime, newMaxTime, AddressOf CallbackNumberOfValuesInTimeFrame))

            Return Me._minNumberOfValuesInTimeFrame
        End Function

        Private Sub CallbackNumberOfValuesInTimeFrame(ByVal count As Integer)
            ' Equal or larger counts leave the minimum unchanged.
            If count < Me._minNumberOfValuesInTimeFrame Then
                Me._minNumberOfValuesInTimeFrame = count
            End If
        End Sub

        ''' <summary>
        ''' This extra contructor is ment for reducing code. Therefore it is private.
        ''' </summary>
        Private Sub New(ByVal minTime As Double, ByVal maxTime As Double, ByVal minValue As Double, ByVal maxValue As Double, ByVal internallyCalled As Boolean)
            ' The flag only separates this overload from the public constructor. Passing False
            ' throws.
            If Not internallyCalled Then
                Throw New ArgumentNullException("internallyCalled")
            End If

            Dim realNumberExceptionMessage As String = My.Resources.Strings.ViewGroupData_ValueHastoBeNumeric

            ' Non-finite bounds are rejected here so that later zoom and midpoint arithmetic works
            ' on real numbers.
            If Double.IsNaN(minTime) OrElse Double.IsInfinity(minTime) Then
                Throw New ArgumentException(realNumberExceptionMessage, NameOf(minTime))
            End If

            If Double.IsNaN(maxTime) OrElse Double.IsInfinity(maxTime) Then
                Throw New ArgumentException(realNumberExceptionMessage, NameOf(maxTime))
            End If

            If Double.IsNaN(minValue) OrElse Double.IsInfinity(minValue) Then
                Throw New ArgumentException(realNumberExceptionMessage, NameOf(minValue))
            End If

            If Double.IsNaN(maxValue) OrElse Double.IsInfinity(maxValue) Then
                Throw New ArgumentException(realNumberExceptionMessage, NameOf(maxValue))
            End If

            Me.SetTime(minTime, maxTime)
            Me.SetValue(minValue, maxValue)
        End Sub

        Private Sub SetValue(ByVal newMinValue As Double, ByVal newMaxValue As Double)
            ' Reversed input is swapped: (5, -2) is stored as min -2, max 5. Equal values give an
            ' empty range.
            If (newMinValue < newMaxValue) Then
                Me.SetMinValue = newMinValue
                Me.SetMaxValue = newMaxValue
            Else
                Me.SetMinValue = newMaxValue
                Me.SetMaxValue = newMinValue
            End If
        End Sub

        Private Sub SetTime(ByVal newMinTime As Double, ByVal newMaxTime As Double)
            ' Reversed input is swapped: (5, -2) is stored as min -2, max 5. Equal values give an
            ' empty range.
            If (newMinTime < newMaxTime) Then
                Me._minTime = newMinTime
                Me._maxTime = newMaxTime
            Else
                Me._minTime = newMaxTime
                Me._maxTime = newMinTime
            End If
        End Sub

        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            If obj Is Nothing OrElse obj.GetType() IsNot Me.GetType() Then
                Return False
            End If

            Dim target = DirectCast(obj, ViewGroupData)
            ' Zoom factors and the original view are not compared. Views with the same ranges and
            ' unit are equal however they were reached. Object.Equals on doubles treats NaN as
            ' equal to NaN.
            If Object.Equals(target.MaxTime, Me.MaxTime) _
            And Object.Equals(target.MinTime, Me.MinTime) _
            And Object.Equals(target.MaxValue, Me.MaxValue) _
            And Object.Equals(target.MinValue, Me.MinValue) _
            And target.Unit.Equals(Me.Unit) Then
                Return True
            Else
                Return False
            End If
        End Function

        Public Overrides Function GetHashCode() As Integer
            ' Uses the same members as Equals, so equal views produce equal hash codes.
            Return Me.MaxTime.GetHashCode() Xor Me.MinTime.GetHashCode() Xor Me.MaxValue.GetHashCode() Xor Me.MinValue.GetHashCode() Xor Me.Unit.GetHashCode()
        End Function

        Public Overrides Function ToString() As String
            Return String.Format("ViewGroupData (Time: {0} to {1}, Value: {2} to {3})", Me._minTime, Me._maxTime, Me.MinValue, Me.MaxValue)
        End Function

        ''' <summary>
        ''' This methods zooms into the data or zooms it out of the data.
        ''' The duration of the (maybe new) part is adjusted accordingly and
        ''' works relatively to the min and the max time.
        ''' </summary>
        ''' <param name="newZoomFactorValue">Determines the new zoom factor compared 
        ''' to the actual zoom factor.
        ''' If the given value is greater than the actual one, then the visible time couse will be enlarged.
        ''' Therefore the given value must be &gt; 0.</param>
        ''' <param name="newZoomFactorTime">Determines the new zoom factor compared 
        ''' to the actual zoom factor.
        ''' If the given value is greater than the actual one, then the visible time couse will be enlarged.
        ''' Therefore the given value must be &gt; 0.</param>
        ''' <remarks><![CDATA[The new zoom factors are added to the overall zoom factors. 
        ''' Thus e.g. if zoomed by 0,5 and then by 8 the total zoom factor is 4 (= 0.5 * 8).]]></remarks>
        Public Sub ZoomCentered(ByVal newZoomFactorValue As Double, ByVal newZoomFactorTime As Double)
            ' The range length is divided by the factor. For example, a factor of 2 on 0..10 gives
            ' 2.5..7.5, and 0.5 gives -5..15.
            If (newZoomFactorValue <= 0) Then
                Throw New ArgumentException(My.Resources.Strings.ViewGroupData_ZoomCentered_ZoomFactorHasToBeGreater0, "newZoomFactorValue")
            End If

            If (newZoomFactorTime <= 0) Then
                Throw New ArgumentException(My.Resources.Strings.ViewGroupData_ZoomCentered_ZoomFactorHasToBeGreater0, "newZoomFactorTime")
            End If

            ' Zooming from NaN or infinite bounds would produce non-finite bounds.
            If Not Me.AllPropertiesAreRealNumeric() Then
                Throw New GraphTransformException("The initial values are not real numeric.")
            End If

            ' CalculateMinMax takes the maximum before the minimum.
            Dim newTimeMinMax As MinMax = CalculateMinMax(newZoomFactorTime, Me._maxTime, Me._minTime)
            Dim newValueMinMax As MinMax = CalculateMinMax(newZoomFactorValue, Me.MaxValue, Me.MinValue)

            ' Factors multiply cumulatively: 0.5 then 8 gives 4. A product that overflows to
            ' infinity is stored as Double.MaxValue.
            Dim finalZoomFactorTime As Double = CalculateZoomFactor(newZoomFactorTime, Me.ZoomFactorTime)
            Dim finalZoomFactorValue As Double = CalculateZoomFactor(newZoomFactorValue, Me.ZoomFactorValue)

            ' Values are clamped to the original range, but time is not. For example, with an
            ' original value range of 0..10, zooming by 0.5 asks for -5..15 but stores 0..10,
            ' while the value zoom factor still records 0.5.
            Me.SetZoomFactorsAndRanges(finalZoomFactorValue, finalZoomFactorTime, newTimeMinMax, newValueMinMax)

            RaiseEvent ViewPortChanged(Me, New EventArgs())
        End Sub

        Private Shared Function CalculateZoomFactor(ByVal zoomFactor As Double, ByVal currentZoomFactor As Double) As Double
            zoomFactor *= currentZoomFactor

            If (Double.IsInfinity(zoomFactor)) Then
                zoomFactor = Double.MaxValue
            End If

            Return zoomFactor
        End Function

        ''' <summary>
        ''' Each value bound is clamped independently, so clipping one side does not shift the
        ''' other.
        ''' </summary>
        Private Sub SetZoomFactorsAndRanges(ByVal newZoomFactorValue As Double, ByVal newZoomFactorTime As Double, ByVal time As MinMax, ByVal value As MinMax)
            'set values to be painted
            Me._minTime = time.Min
            Me._maxTime = time.Max

            Me.SetMinValue = value.Min
            Me.SetMaxValue = value.Max

            Me._zoomFactorTime = newZoomFactorTime
            Me._zoomFactorValue = newZoomFactorValue
        End Sub

        ''' <summary>
        ''' This methods resets all things to the original values.
        ''' </summary>
        Public Sub ViewPortReset() Implements IGraphTransforms.Reset
            ' Views that serve as original views have no original view of their own, so calling
            ' this on them throws.
            If (Me._originalView Is Nothing) Then
                Throw New GraphTransformException("There is no original view.")
            End If

            ' A negative original end time is lifted to 0. The minimum is copied unchanged, so it
            ' stays at or below the maximum. For example, -5..-3 becomes -5..0.
            Me._maxTime = If(Me._originalView.MaxTime > 0.0, Me._originalView.MaxTime, 0.0)
            Me._minTime = Me._originalView.MinTime
            Me.SetMaxValue = Me._originalView.MaxValue
            Me.SetMinValue = Me._originalView.MinValue
            Me._zoomFactorTime = 1
            Me._zoomFactorValue = 1

            RaiseEvent ViewPortChanged(Me, New EventArgs())
        End Sub

        ''' <summary>
        ''' This method sets the center of the current view port.
        ''' </summary>
        ''' <param name="timeMidPoint">The time at which the view should be centered.</param>
        ''' <param name="valueMidPoint">The value at which the view should be centered.</param>
        ''' <remarks>The current zoom factor is used.</remarks>
        Public Sub SetViewPort(ByVal timeMidPoint As Double, ByVal valueMidPoint As Double) Implements IGraphTransforms.SetViewPort
            ' These are the one-argument overloads: the duration and value span are kept, and only
            ' the centre moves.
            Me.SetTime(timeMidPoint)

            Me.SetValue(valueMidPoint)

            RaiseEvent ViewPortChanged(Me, New EventArgs())
        End Sub

        ''' <summary>
        ''' This method sets the view port.
        ''' </summary>
        ''' <param name="newMinTime">The new time when to start.</param>
        ''' <param name="newMaxTime">The new time when to stop.</param>
        ''' <param name="newNormalizedMinValue">The new minimum value to be shown.</param>
        ''' <param name="newNormalizedMaxValue">The new maximum value to be shown.</param>
        Public Sub SetViewPort(ByVal newMinTime As Double, ByVal newMaxTime As Double, ByVal newNormalizedMinValue As Integer, ByVal newNormalizedMaxValue As Integer)
            ' The two bounds are ordered. Equal times give a zero duration.
            Me._minTime = If(newMinTime < newMaxTime, newMinTime, newMaxTime)
            Me._maxTime = If(newMaxTime > newMinTime, newMaxTime, newMinTime)

            ' Conversion must happen before ordering and clamping, because both work on real
            ' values.
            Dim min = Me._valueNormalizer.GetRealValue(newNormalizedMinValue)
            Dim max = Me._valueNormalizer.GetRealValue(newNormalizedMaxValue)

            Me.SetMinValue = If(min < max, min, max)
            Me.SetMaxValue = If(max > min, max, min)

            RaiseEvent ViewPortChanged(Me, New EventArgs())
        End Sub


        Public Sub SetViewPortTime(ByVal timeMidPoint As Double) Implements IGraphTransforms.SetViewPortTime
            Me.SetTime(timeMidPoint)

            RaiseEvent ViewPortChanged(Me, New EventArgs())
        End Sub

        Public Sub SetViewPortNormalizedValue(ByVal normalizedValueMidPoint As Integer) Implements IGraphTransforms.SetViewPortNormalizedValue
            Dim valueMidPoint As Double = Me._valueNormalizer.GetRealValue(normalizedValueMidPoint)

            Me.SetValue(valueMidPoint)

            RaiseEvent ViewPortChanged(Me, New EventArgs())
        End Sub

        Private Sub SetValue(ByVal valueMidPoint As Double)
            ' Example: on 0..10 the midpoint is 5. Centring on 8 gives change -3 and requests
            ' 3..13. If the original maximum is 10, the top is clamped and the span shrinks to
            ' 3..10.
            Dim currentMidValue As Double = (Me.MaxValue - Me.MinValue) / 2.0R + Me.MinValue
            Dim change As Double = currentMidValue - valueMidPoint

            Me.SetMinValue = Me.MinValue - change
            Me.SetMaxValue = Me.MaxValue - change
        End Sub

        Private Sub SetTime(ByVal timeMidPoint As Double)
            ' Time is not clamped, so the window can move before 0 or past the original end.
            Dim halfDuration = Me.Duration / 2.0R

            Me._minTime = timeMidPoint - halfDuration
            Me._maxTime = timeMidPoint + halfDuration
        End Sub

        ''' <summary>
        ''' Calculates the new min and the max based on the given zoom factor and the current max and min.
        ''' </summary>
        ''' <param name="zoomFactor">The zoom factor.</param>
        ''' <param name="currentMax">The current max value. It is used as the basis where to start.</param>
        ''' <param name="currentMin">The current min value. It is used as the basis where to start.</param>
        ''' <returns>Returns a <see cref="ViewGroupData.MinMax"/> object in which the 
        ''' new min and max values are set.</returns>
        Private Shared Function CalculateMinMax(ByVal zoomFactor As Double, ByVal currentMax As Double, ByVal currentMin As Double) As MinMax
            'recalculate the new time layout
            'calculate old time
            Dim length = currentMax - currentMin

            'calculate new time
            Dim newLenght = length / zoomFactor

            'calculate new min and max according midPoint
            Dim newMin = (length - newLenght) / 2.0R + currentMin
            ' Example: current 0..10 and factor 2 give new length 5 and newMin (10 - 5) / 2 + 0 =
            ' 2.5, so the result is 2.5..7.5. The midpoint is kept.
            Dim newMax = newMin + newLenght

            Return New MinMax() With {.Max = newMax, .Min = newMin}
        End Function

        ''' <summary>
        ''' Creates a real and deep copy of this object.
        ''' </summary>
        Public Function Clone() As Object Implements ICloneable.Clone
            ' The initializer runs after the constructor, so the bounds are copied unclamped
            ' before _originalView is attached. The original view references are shared, not
            ' copied, so a clone can recreate its original view. Event subscriptions are not
            ' carried over.
            Return New ViewGroupData(Me.MinTime, Me.MaxTime, Me.MinValue, Me.MaxValue, True) With {
                ._zoomFactorTime = Me.ZoomFactorTime,
                ._zoomFactorValue = Me.ZoomFactorValue,
                ._originalView = Me._originalView,
                ._entireOriginalView = Me._entireOriginalView
            }
        End Function

        ''' <summary>
        ''' Checks that all values are not NaN and the are not infinity.
        ''' </summary>
        ''' <returns>Returns <code>true</code> is everything is ok, else <code>false</code>.</returns>
        Private Function AllPropertiesAreRealNumeric() As Boolean
            ' This covers both value and time bounds, because ZoomCentered recalculates all four.
            If Double.IsInfinity(Me.MaxValue) _
            OrElse Double.IsInfinity(Me.MinValue) _
            OrElse Double.IsNaN(Me.MaxValue) _
            OrElse Double.IsNaN(Me.MinValue) _
            OrElse Double.IsInfinity(Me._maxTime) _
            OrElse Double.IsInfinity(Me._minTime) _
            OrElse Double.IsNaN(Me._maxTime) _
            OrElse Double.IsNaN(Me._minTime) Then
                Return False
            End If

            Return True
        End Function

#End Region

        ''' <summary>
        ''' Subclass for holding min and max value.
        ''' </summary>
        Private Class MinMax
            Public Max As Double
            Public Min As Double
        End Class
    End Class
End Namespace
