Imports System.Linq

Namespace Obdedex.MeasurementFramework.Formats
    ''' <summary>
    ''' The view port of a whole graph, taken over all of its view groups: the visible time range
    ''' and normalized value range (the union of the groups' current views), and the extent of
    ''' the data (the union of the groups' original views). Values are read from the groups on
    ''' every access, so they follow zooming. Without groups every value is 0.
    ''' </summary>
    Public Class GlobalViewPortData
        Private ReadOnly _viewGroups As IEnumerable(Of ViewGroupData)

        ''' <summary>
        ''' Creates the global view port over the given view groups.
        ''' </summary>
        Public Sub New(viewGroups As IEnumerable(Of ViewGroupData))
            Me._viewGroups = viewGroups
        End Sub

        ''' <summary>
        ''' Gets the earliest visible time of all groups.
        ''' </summary>
        Public ReadOnly Property MinTime As Double
            Get
                Return Me._viewGroups.Select(Function(v) v.MinTime).DefaultIfEmpty().Min()
            End Get
        End Property

        ''' <summary>
        ''' Gets the latest visible time of all groups.
        ''' </summary>
        Public ReadOnly Property MaxTime As Double
            Get
                Return Me._viewGroups.Select(Function(v) v.MaxTime).DefaultIfEmpty().Max()
            End Get
        End Property

        ''' <summary>
        ''' Gets the lowest visible normalized value of all groups.
        ''' </summary>
        Public ReadOnly Property NormalizedValueMin As Integer
            Get
                Return Me._viewGroups.Select(Function(v) v.NormalizedMinValue).DefaultIfEmpty().Min()
            End Get
        End Property

        ''' <summary>
        ''' Gets the highest visible normalized value of all groups.
        ''' </summary>
        Public ReadOnly Property NormalizedValueMax As Integer
            Get
                Return Me._viewGroups.Select(Function(v) v.NormalizedMaxValue).DefaultIfEmpty().Max()
            End Get
        End Property

        ''' <summary>
        ''' Gets the earliest time of the data of all groups, whatever is visible.
        ''' </summary>
        Public ReadOnly Property ExtendMinTime As Double
            Get
                Return Me._viewGroups.Select(Function(v) OriginalOf(v).MinTime).DefaultIfEmpty().Min()
            End Get
        End Property

        ''' <summary>
        ''' Gets the latest time of the data of all groups, whatever is visible.
        ''' </summary>
        Public ReadOnly Property ExtendMaxTime As Double
            Get
                Return Me._viewGroups.Select(Function(v) OriginalOf(v).MaxTime).DefaultIfEmpty().Max()
            End Get
        End Property

        ''' <summary>
        ''' Gets the highest normalized value of the data of all groups, whatever is visible.
        ''' </summary>
        Public ReadOnly Property ExtendNormalizedValueMax As Integer
            Get
                Return Me._viewGroups.Select(Function(v) OriginalOf(v).NormalizedMaxValue).DefaultIfEmpty().Max()
            End Get
        End Property

        Private Shared Function OriginalOf(view As ViewGroupData) As ViewGroupData
            Return If(view.OriginalView, view)
        End Function
    End Class
End Namespace
