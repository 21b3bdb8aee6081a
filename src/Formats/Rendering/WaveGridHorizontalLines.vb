' Draws the horizontal lines of a wave grid. A HorizontalLineRenderer built on the same view port
' computes the line points for the target's size. The base format turns those points into a WPF
' Path that becomes the grid graph.
Imports System.Windows.Shapes
Imports System.Windows
Imports Obdedex.LogWrapper.Base
Imports Obdedex.MeasurementFramework.Formats.SpecialFormats
Imports Obdedex.MeasurementFramework.Units

Namespace Obdedex.MeasurementFramework.Formats.Rendering
    Public Class WaveGridHorizontalLines
        Inherits WaveGrid


        Private ReadOnly _renderer As HorizontalLineRenderer

        Public Sub New(format As GridPathFormat, viewPort As IViewPort, ByVal mainUnit As AtomUnit)
            MyBase.New(format, viewPort)
            _renderer = New HorizontalLineRenderer(viewPort)
            ' The main unit is handed to the renderer once here and is not changed afterwards by
            ' this class.
            _renderer.MainUnit = mainUnit
        End Sub

        ''' <summary>
        '''   Start Render Process For Horizontal Line Grid
        ''' </summary>
        Public Overrides Sub BeginRender(renderTarget As FrameworkElement)
            MyBase.BeginRender(renderTarget)
            Log.Debug("HorizontalLineRenderer, current ViewPort:" & ViewPort.ToString)
            ' Points are computed from the target's current RenderSize, so the lines fit the size
            ' measured at the time BeginRender is called.
            Dim pointsCollection As ListOfPointsCollection = _renderer.RenderData(renderTarget.RenderSize, Nothing)
            ' The target's Visibility is passed on, so the built path follows the target's
            ' visibility state.
            Dim path As Path = Format.BuildPath(pointsCollection, renderTarget.Visibility)
            SetGraph = path

            EndRender()
        End Sub

        Public Overrides Function Equals(obj As Object) As Boolean
            Dim typedObj As WaveGridHorizontalLines = TryCast(obj, WaveGridHorizontalLines)
            If typedObj Is Nothing Then
                Return False
            End If
            ' Equality is whatever the base class decides, limited to objects that are also
            ' WaveGridHorizontalLines; any other type is unequal.
            If MyBase.Equals(typedObj) Then
                Return True
            End If
            Return False
        End Function

        ' ReSharper disable once NonReadonlyMemberInGetHashCode
        Public Overrides Function GetHashCode() As Integer
            ' Mixing in the renderer type's hash keeps this grid's hash apart from a base-class
            ' grid with the same base state.
            Return MyBase.GetHashCode() Xor GetType(HorizontalLineRenderer).GetHashCode()
        End Function


    End Class
End Namespace
