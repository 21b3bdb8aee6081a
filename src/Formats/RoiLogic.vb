' Turns mouse clicks on the scroll viewer into a pair of region-of-interest markers and keeps the
' region values in step with them. The first click places the first marker, the second click
' places the second, and each later click moves whichever marker is nearer. A placement stores the
' position, raises SetRoiMarker1 or SetRoiMarker2 with the DIP point, then sets the flag. Setting
' the flag recalculates RoiValues once both markers are set and raises RoiPortIsActiveChanged when
' the both-set state flips. A new measurement or new rendered waves clears everything and sends
' both markers to the neutral point.
Imports System.Windows
Imports Obdedex.MeasurementFramework.Formats.Rendering.ROI.RoiValuesCalculator

Namespace Obdedex.MeasurementFramework.Formats
Partial Friend Class RoiLogic
    Implements IDisposable


    Public Event SetRoiMarker1 As EventHandler(Of PositionEventArgs)
    Public Event SetRoiMarker2 As EventHandler(Of PositionEventArgs)
    Public Event RoiValuesUpdated As EventHandler
    Public Event RoiPortIsActiveChanged As EventHandler

    Public ReadOnly Property FirstRoiMarker() As LogicalRoiMarker
        Get
            Return _firstRoiMarker
        End Get
    End Property

    Public ReadOnly Property SecondRoiMarker() As LogicalRoiMarker
        Get
            Return _secondRoiMarker
        End Get
    End Property


    Public ReadOnly Property RoiValues As RoiValuesCalculator
        Get
            Return _roiValues
        End Get
    End Property

    ''' <summary>
    ''' The private setter goes through SetRoiMarker, so every flag change also updates values and
    ''' notifications.
    ''' </summary>
    Public Property FirstRoiMarkerIsSet As Boolean
        Get
            Return FirstRoiMarker.RoiMarkerIsSet
        End Get
        Private Set(value As Boolean)
            SetRoiMarker(_firstRoiMarker, value)
        End Set
    End Property

    Public Property SecondRoiMarkerIsSet As Boolean
        Get
            Return _secondRoiMarker.RoiMarkerIsSet
        End Get
        Private Set(value As Boolean)
            SetRoiMarker(_secondRoiMarker, value)
        End Set
    End Property

    Public ReadOnly Property IsRoiPortSet As Boolean
        Get
            Return FirstRoiMarkerIsSet AndAlso SecondRoiMarkerIsSet
        End Get
    End Property

    Public Sub New(scrollViewer As ScrollViewerViewModel)
        _scrollViewer = scrollViewer

        _firstRoiMarker = New LogicalRoiMarker(_scrollViewer)
        _secondRoiMarker = New LogicalRoiMarker(_scrollViewer)

        AddHandler _scrollViewer.RenderedWavesChanged, AddressOf OnRenderedWavesChanged
        AddHandler _scrollViewer.SizeChanged, AddressOf OnSizeChanged
        AddHandler _scrollViewer.Loaded, AddressOf OnLoaded
        AddHandler _scrollViewer.CurrentMeasurementChanged, AddressOf OnCurrentMeasurementChanged

        _roiValues = New RoiValuesCalculator()
    End Sub

    ''' <summary>
    ''' The both-set state is captured before the flag changes so that a transition can be detected.
    ''' Clearing two set markers flips it at the first flag only, so RoiPortIsActiveChanged is
    ''' raised once.
    ''' </summary>
    Private Sub SetRoiMarker(roiMarker As LogicalRoiMarker, value As Boolean)
        Dim lastIsRoiPortSet = IsRoiPortSet
        roiMarker.RoiMarkerIsSet = value
        UpdateRoiValues()
        If Not (lastIsRoiPortSet = IsRoiPortSet) Then
            RaiseEvent RoiPortIsActiveChanged(Me, New EventArgs())
        End If
    End Sub

    Private Sub OnCurrentMeasurementChanged(sender As Object, e As EventArgs)
        ClearRoi()
    End Sub

    ''' <summary>
    ''' With no current measurement, a click only clears the ROI. Checking the second marker before
    ''' the first fills the next empty slot, and once both markers are set a click moves one of them
    ''' instead of starting over.
    ''' </summary>
    Public Sub MouseClick(position As Point)
        If _scrollViewer.CurrentMeasurement Is Nothing Then
            ClearRoi()
            Return
        End If
        If SecondRoiMarkerIsSet Then
            ResetNearestRoiMarker(position)
            Return
        End If

        If FirstRoiMarkerIsSet Then
            SetSecondRoiMarker(position)
            Return
        End If

        SetFirstRoiMarker(position)
    End Sub

    Public Sub ClearRoi()
        ' Values are cleared here because resetting the flags does not recalculate:
        ' UpdateRoiValues returns early once either flag is false.
        _roiValues.ClearAllValues()
        SetMarkerOutOfWindow()
        ResetRoiMarkerSetFlags()
    End Sub


    Friend Sub SetSecondRoiMarker(positionInDip As Point)
        ' The position is stored before the flag is set, so the RoiPort built in UpdateRoiValues
        ' sees the new time and value.
        _secondRoiMarker.SetPosition(positionInDip)
        RaiseEvent SetRoiMarker2(Me, New PositionEventArgs(positionInDip))
        SecondRoiMarkerIsSet = True
    End Sub

    ''' <summary>
    ''' Compares squared DIP distances at the current zoom; on a tie, the second marker moves.
    ''' </summary>
    Private Sub ResetNearestRoiMarker(positionInDip As Point)
        Dim dist1 = _firstRoiMarker.GetDistance(positionInDip)
        Dim dist2 = _secondRoiMarker.GetDistance(positionInDip)

        If dist1 < dist2 Then
            SetFirstRoiMarker(positionInDip)
        Else
            SetSecondRoiMarker(positionInDip)
        End If
    End Sub

    Friend Sub SetFirstRoiMarker(positionInDip As Point)
        _firstRoiMarker.SetPosition(positionInDip)
        RaiseEvent SetRoiMarker1(Me, New PositionEventArgs(positionInDip))
        FirstRoiMarkerIsSet = True
    End Sub

    Private Sub OnRenderedWavesChanged(sender As Object, e As ObjectChangedEventArgs)
        ' The ROI is cleared between the old and new collections, so markers placed on the
        ' previous waves are dropped.
        RemoveRenderedWavesEventHandler(DirectCast(e.OldValue, FormattedMeasurementItemCollectionForGraphRepresentation))
        ClearRoi()
        AddRenderedWavesEventHandler(DirectCast(e.NewValue, FormattedMeasurementItemCollectionForGraphRepresentation))
    End Sub

    Private Sub OnLoaded(sender As Object, e As RoutedEventArgs)
    End Sub


    Private Sub SetMarkerOutOfWindow()
        ' The neutral point depends only on the scroll viewer, so the first marker's point serves
        ' for both.
        Dim position = _firstRoiMarker.GetNeutralPoint()
        RaiseEvent SetRoiMarker1(Me, New PositionEventArgs(position))
        RaiseEvent SetRoiMarker2(Me, New PositionEventArgs(position))
    End Sub

    Private Sub ResetRoiMarkerSetFlags()
        FirstRoiMarkerIsSet = False
        SecondRoiMarkerIsSet = False
    End Sub

    ''' <summary>
    ''' Re-announces only the set markers, each at a DIP point recomputed from its stored time and
    ''' value.
    ''' </summary>
    Private Sub OnRedrawNeeded(sender As Object, e As EventArgs)
        If FirstRoiMarkerIsSet Then
            Dim position = _firstRoiMarker.PositionInDip
            RaiseEvent SetRoiMarker1(Me, New PositionEventArgs(position))
        End If
        If SecondRoiMarkerIsSet Then
            Dim position = _secondRoiMarker.PositionInDip
            RaiseEvent SetRoiMarker2(Me, New PositionEventArgs(position))
        End If
    End Sub


    ''' <summary>
    ''' Waits until both markers are set. It then gives the calculator an ordered RoiPort, the
    ''' rendered waves and the current measurement, and reports the update.
    ''' </summary>
    Private Sub UpdateRoiValues()
        If Not FirstRoiMarkerIsSet Then Return
        If Not SecondRoiMarkerIsSet Then Return
        Dim roiWindow = GetRoiPort()
        _roiValues.RoiWindow = roiWindow
        _roiValues.Update(_scrollViewer.RenderedWaves, _scrollViewer.CurrentMeasurement)
        RaiseEvent RoiValuesUpdated(Me, New EventArgs())
    End Sub

    Private Function GetRoiPort() As RoiPort
        Return New RoiPort(_firstRoiMarker, _secondRoiMarker)
    End Function

    ''' <summary>
    ''' After a resize, stored times and values map to new DIP points, so set markers are re-sent at
    ''' their recomputed positions.
    ''' </summary>
    Private Sub OnSizeChanged(sender As Object, e As SizeChangedEventArgs)
        If FirstRoiMarkerIsSet Then
            Dim position = _firstRoiMarker.PositionInDip
            RaiseEvent SetRoiMarker1(Me, New PositionEventArgs(position))
        End If
        If SecondRoiMarkerIsSet Then
            Dim position = _secondRoiMarker.PositionInDip
            RaiseEvent SetRoiMarker2(Me, New PositionEventArgs(position))
        End If
    End Sub

    Private _isDisposed As Boolean
    Private ReadOnly _scrollViewer As ScrollViewerViewModel
    Private ReadOnly _firstRoiMarker As LogicalRoiMarker
    Private ReadOnly _secondRoiMarker As LogicalRoiMarker

    Private ReadOnly _roiValues As RoiValuesCalculator

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
End Class
End Namespace
