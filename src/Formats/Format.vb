Imports System.ComponentModel
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports Obdedex.MeasurementFramework.Common
Imports Obdedex.MeasurementFramework.Measurement

Namespace Obdedex.MeasurementFramework.Formats

    ''' <summary>
    ''' Base of all formats. A format turns a measurement item into a text or a graph
    ''' representation. Every member has a default, so a subclass overrides only what it supports;
    ''' every subclass needs a parameterless constructor (ValueBase.StandardFormat creates it).
    ''' </summary>
    Public Class Format
        Implements INotifyPropertyChanged

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

#Region "Capabilities"

        ''' <summary>
        ''' True when FormatToStringRepresentation gives a text for the item. Default False.
        ''' </summary>
        Public Overridable ReadOnly Property SupportsStringRepresentation As Boolean
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' True when FormatToGraphRepresentation gives a graph item. Default False.
        ''' </summary>
        Public Overridable ReadOnly Property SupportsGraphRepresentation As Boolean
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' True when FormatForGraph computes the final point lists. Default False.
        ''' </summary>
        Public Overridable ReadOnly Property SupportsLateFormat As Boolean
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' True when FormatForGraphPreview computes preview point lists. Default False.
        ''' </summary>
        Public Overridable ReadOnly Property SupportsLateFormatPreview As Boolean
            Get
                Return False
            End Get
        End Property

#End Region

#Region "Formatting"

        ''' <summary>
        ''' Builds the text representation of the item. The base supports none and throws
        ''' NotSupportedException; check SupportsStringRepresentation first.
        ''' </summary>
        Public Overridable Function FormatToStringRepresentation(item As MeasurementItem, culture As CultureInfo) As FormattedMeasurementItemForStringRepresentation
            Throw New NotSupportedException(String.Format(CultureInfo.InvariantCulture, "{0} has no string representation.", Me.GetType().Name))
        End Function

        ''' <summary>
        ''' Builds the graph representation of the item. The base supports none and throws
        ''' NotSupportedException; check SupportsGraphRepresentation first.
        ''' </summary>
        Public Overridable Function FormatToGraphRepresentation(item As MeasurementItem, culture As CultureInfo, viewGroupData As ViewGroupData) As FormattedMeasurementItemForGraphRepresentation
            Throw New NotSupportedException(String.Format(CultureInfo.InvariantCulture, "{0} has no graph representation.", Me.GetType().Name))
        End Function

        ''' <summary>
        ''' Final point lists of the formatted item; the base has nothing to draw and returns a new
        ''' empty collection.
        ''' </summary>
        Public Overridable Function FormatForGraph(formattedItem As FormattedMeasurementItem) As ListOfPointsCollection
            Return New ListOfPointsCollection()
        End Function

        ''' <summary>
        ''' Preview point lists of the formatted item; the base has nothing to draw and returns a
        ''' new empty collection.
        ''' </summary>
        Public Overridable Function FormatForGraphPreview(formattedItem As FormattedMeasurementItem, renderOnlyPreview As Boolean) As ListOfPointsCollection
            Return New ListOfPointsCollection()
        End Function

        ''' <summary>
        ''' Builds a frozen geometry of one open polyline per point list, so it can be built on a
        ''' pool thread and used on the UI thread.
        ''' </summary>
        Public Overridable Function BuildPathGeometry(pathFigure As ListOfPointsCollection) As Geometry
            Return FormatForValueOfWave.BuildStreamGeometry(pathFigure)
        End Function

        ''' <summary>
        ''' Builds the path shown for the item: the geometry when the item is visible, otherwise an
        ''' empty geometry. The base sets no stroke or fill.
        ''' </summary>
        Protected Overridable Function BuildPath(geometry As Geometry, item As FormattedMeasurementItemForGraphRepresentation) As Path
            If item.Visibility = Visibility.Visible Then
                Return New Path() With {.Data = geometry}
            End If
            Return New Path() With {.Data = System.Windows.Media.Geometry.Empty}
        End Function

        ''' <summary>
        ''' Builds the path shown for the item through the overridable BuildPath of the format.
        ''' </summary>
        Public Function BuildPath(item As FormattedMeasurementItemForGraphRepresentation, geometry As Geometry) As Path
            Return Me.BuildPath(geometry, item)
        End Function

#End Region

#Region "Helpers"

        ''' <summary>
        ''' A new empty format (supports neither text nor graph).
        ''' </summary>
        Public Shared Function Empty() As Format
            Return New FormatEmpty()
        End Function

        ''' <summary>
        ''' True when the item's result derives from <paramref name="type"/>, which may be an open
        ''' generic type such as ValueWithPrecisionAndUnit(Of ). False when the item has no result.
        ''' </summary>
        Protected Shared Function IsItemsValueFormatTypeCompatible(item As MeasurementItem, type As Type) As Boolean
            If item.Result Is Nothing Then Return False
            Return item.Result.GetType().IsSubclassOfRawGeneric(type)
        End Function

        Protected Sub OnPropertyChanged(propertyName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End Sub

#End Region

    End Class

End Namespace
