' Attaches to a ScrollViewerViewModel and shows or hides a ZoomAdorner over it according to the
' IsVisible dependency property. OnAttached captures the associated object and applies the current
' IsVisible value. Later changes arrive through OnIsVisibleChanged. Showing creates a fresh
' adorner and binds its Template to this behaviour's Template; hiding detaches the adorner and
' drops it.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Interactivity

Namespace Obdedex.MeasurementFramework.Formats
Public Class ScrollViewerViewModellZoomBehaviour
    Inherits Behavior(Of ScrollViewerViewModel)

#Region "fields"

    Private _adorner As ZoomAdorner
    Private _scrollViewer As ScrollViewerViewModel

#End Region

#Region "properties"

    ''' <summary>
    ''' Changes made before attachment are ignored by the callback and picked up later in
    ''' OnAttached.
    ''' </summary>
    Public Shared ReadOnly IsVisibleProperty As _
       DependencyProperty = _
       DependencyProperty.Register("IsVisible", _
          GetType(Boolean), _
          GetType(ScrollViewerViewModellZoomBehaviour), _
          New UIPropertyMetadata(False, AddressOf OnIsVisibleChanged))

    Public Shared ReadOnly TemplateProperty As _
       DependencyProperty = _
       DependencyProperty.Register("Template", _
          GetType(ControlTemplate), _
          GetType(ScrollViewerViewModellZoomBehaviour), _
          New UIPropertyMetadata(Nothing))

    Public Property IsVisible() As Boolean
        Get
            Return GetValue(IsVisibleProperty)
        End Get
        Set(ByVal value As Boolean)
            SetValue(IsVisibleProperty, value)
        End Set
    End Property

    Private Shared Sub OnIsVisibleChanged(ByVal sender As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        Dim behaviour = TryCast(sender, ScrollViewerViewModellZoomBehaviour)
        ' Before OnAttached there is no scroll viewer to decorate, so the new value is only
        ' stored.
        If behaviour._scrollViewer Is Nothing Then Return
        behaviour.HandleVisibility(e.NewValue)
    End Sub

#End Region

#Region "overrides"

    Protected Overrides Sub OnAttached()
        MyBase.OnAttached()
        _scrollViewer = AssociatedObject
        HandleVisibility(IsVisible)
    End Sub

#End Region

#Region "methods"

    Private Sub HandleVisibility(ByVal isVisible As Boolean)
        If isVisible Then
            AttachAdorner()
        Else
            DetachAdorner()
        End If
    End Sub

    Private Sub DetachAdorner()
        If _adorner IsNot Nothing Then
            _adorner.Detach()
            _adorner = Nothing
        End If
    End Sub

    Private Sub AttachAdorner()
        Console.WriteLine("Behaviour::AttachAdorner")
        _adorner = New ZoomAdorner(_scrollViewer)
        ' The adorner's template follows this behaviour's Template through a binding rather than a
        ' one-time copy.
        AddBinding(TemplateProperty, ZoomAdorner.TemplateProperty)
    End Sub

    Private Sub AddBinding(ByVal sourceProperty As DependencyProperty, ByVal targetProperty As DependencyProperty)
        Dim binding = New Binding()
        ' The source is the behaviour itself, so later Template changes reach the adorner.
        binding.Source = Me
        binding.Path = New PropertyPath(sourceProperty)
        BindingOperations.SetBinding(_adorner, targetProperty, binding)
    End Sub

#End Region

End Class
End Namespace
