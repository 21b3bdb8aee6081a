Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports Obdedex.MeasurementFramework.Formats.Rendering
Imports Obdedex.MeasurementFramework.Measurement

Namespace Obdedex.MeasurementFramework.Formats
    ''' <summary>
    ''' A scroll viewer that shows rendered waves of the current measurement. It converts between
    ''' its own device independent pixels (DIP, from 0 to ActualWidth and ActualHeight) and the
    ''' time and normalized value of the visible view port of the waves, and zooms the waves to a
    ''' rectangle given in DIP. The ROI and zoom behaviors attach to it.
    ''' </summary>
    Public Class ScrollViewerViewModel
        Inherits ScrollViewer

        Public Shared ReadOnly RenderedWavesProperty As DependencyProperty =
            DependencyProperty.Register(
                "RenderedWaves",
                GetType(FormattedMeasurementItemCollectionForGraphRepresentation),
                GetType(ScrollViewerViewModel),
                New FrameworkPropertyMetadata(Nothing, New PropertyChangedCallback(AddressOf OnRenderedWavesPropertyChanged)))

        Public Shared ReadOnly CurrentMeasurementProperty As DependencyProperty =
            DependencyProperty.Register(
                "CurrentMeasurement",
                GetType(SingleMeasurement),
                GetType(ScrollViewerViewModel),
                New FrameworkPropertyMetadata(Nothing, New PropertyChangedCallback(AddressOf OnCurrentMeasurementPropertyChanged)))

        ''' <summary>
        ''' Raised after RenderedWaves has changed, with the old and the new collection.
        ''' </summary>
        Public Event RenderedWavesChanged As EventHandler(Of ObjectChangedEventArgs)

        ''' <summary>
        ''' Raised after CurrentMeasurement has changed.
        ''' </summary>
        Public Event CurrentMeasurementChanged As EventHandler

        ''' <summary>
        ''' The waves shown in this scroll viewer; their global view port is the visible range.
        ''' </summary>
        Public Property RenderedWaves As FormattedMeasurementItemCollectionForGraphRepresentation
            Get
                Return CType(GetValue(RenderedWavesProperty), FormattedMeasurementItemCollectionForGraphRepresentation)
            End Get
            Set(value As FormattedMeasurementItemCollectionForGraphRepresentation)
                SetValue(RenderedWavesProperty, value)
            End Set
        End Property

        ''' <summary>
        ''' The measurement the rendered waves belong to.
        ''' </summary>
        Public Property CurrentMeasurement As SingleMeasurement
            Get
                Return CType(GetValue(CurrentMeasurementProperty), SingleMeasurement)
            End Get
            Set(value As SingleMeasurement)
                SetValue(CurrentMeasurementProperty, value)
            End Set
        End Property

        Private Shared Sub OnRenderedWavesPropertyChanged(sender As DependencyObject, e As DependencyPropertyChangedEventArgs)
            DirectCast(sender, ScrollViewerViewModel).OnRenderedWavesChanged(New ObjectChangedEventArgs(e.OldValue, e.NewValue))
        End Sub

        Private Shared Sub OnCurrentMeasurementPropertyChanged(sender As DependencyObject, e As DependencyPropertyChangedEventArgs)
            DirectCast(sender, ScrollViewerViewModel).OnCurrentMeasurementChanged(EventArgs.Empty)
        End Sub

        Protected Overridable Sub OnRenderedWavesChanged(e As ObjectChangedEventArgs)
            RaiseEvent RenderedWavesChanged(Me, e)
        End Sub

        Protected Overridable Sub OnCurrentMeasurementChanged(e As EventArgs)
            RaiseEvent CurrentMeasurementChanged(Me, e)
        End Sub

        ''' <summary>
        ''' ScrollViewer marks a left press handled once it takes the focus, which would keep it
        ''' from the MouseLeftButtonDown handler of the zoom adorner. The focus is still taken.
        ''' </summary>
        Protected Overrides Sub OnMouseLeftButtonDown(e As MouseButtonEventArgs)
            MyBase.OnMouseLeftButtonDown(e)
            e.Handled = False
        End Sub

#Region "Conversions"

        ''' <summary>
        ''' Gives the horizontal DIP of a time. Without rendered waves the result is NaN.
        ''' </summary>
        Public Function ConvertTimeToDeviceIndependentPixel(time As Double) As Double
            If RenderedWaves Is Nothing Then Return Double.NaN
            Return GetDipNormalizer().GetDeviceIndependentPixelForTime(time, ActualWidth)
        End Function

        ''' <summary>
        ''' Gives the vertical DIP of a normalized value. Without rendered waves the result is NaN.
        ''' </summary>
        Public Function ConvertNormalizedValueToDeviceIndependendPixel(value As Integer) As Double
            If RenderedWaves Is Nothing Then Return Double.NaN
            Return GetDipNormalizer().GetDeviceIndependentPixelForValue(value, ActualHeight)
        End Function

        ''' <summary>
        ''' Gives the time at a horizontal DIP. Without rendered waves the result is NaN, the
        ''' unset time of an ROI marker.
        ''' </summary>
        Public Function ConvertDeviceIndependentPixelToTime(dip As Double) As Double
            If RenderedWaves Is Nothing Then Return Double.NaN
            Return GetDipNormalizer().GetTimePoint(dip, ActualWidth)
        End Function

        ''' <summary>
        ''' Gives the normalized value at a vertical DIP. Without rendered waves the result is
        ''' Int32.MinValue, the unset value of an ROI.
        ''' </summary>
        Public Function ConvertDeviceIndependentPixelValueToNormalizedValue(dip As Double) As Integer
            If RenderedWaves Is Nothing Then Return Int32.MinValue
            Return GetDipNormalizer().GetNormalizedValue(dip, ActualHeight)
        End Function

        ''' <summary>
        ''' A new normalizer per conversion, so the current view port and the current size are
        ''' used.
        ''' </summary>
        Private Function GetDipNormalizer() As DipNormalizer
            Return New DipNormalizer(RenderedWaves.GlobalViewPortData)
        End Function

#End Region

        ''' <summary>
        ''' Zooms every view group of the rendered waves to the rectangle, given in DIP of this
        ''' scroll viewer: its left and right edges become the visible time range, its bottom and
        ''' top edges the visible normalized value range. Does nothing without rendered waves.
        ''' </summary>
        Public Sub ZoomByRectangle(rect As Rect)
            If RenderedWaves Is Nothing Then Return

            ' All four bounds are converted before the first group changes, because the global
            ' view port follows the groups.
            Dim normalizer = GetDipNormalizer()
            Dim minTime = normalizer.GetTimePoint(rect.Left, ActualWidth)
            Dim maxTime = normalizer.GetTimePoint(rect.Right, ActualWidth)
            Dim normalizedMaxValue = normalizer.GetNormalizedValue(rect.Top, ActualHeight)
            Dim normalizedMinValue = normalizer.GetNormalizedValue(rect.Bottom, ActualHeight)

            For Each viewGroup In RenderedWaves.ViewGroups
                viewGroup.SetViewPort(minTime, maxTime, normalizedMinValue, normalizedMaxValue)
            Next
        End Sub

    End Class
End Namespace
