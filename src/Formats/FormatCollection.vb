Imports System.Globalization
Imports System.Windows
Imports Obdedex.MeasurementFramework.Measurement

Namespace Obdedex.MeasurementFramework.Formats
    ''' <summary>
    ''' Formats whole collections of measurement items, looking up the format of each item in a
    ''' format dictionary. The base class supports no graph representation.
    ''' </summary>
    Public Class FormatCollection
        Private ReadOnly _formatDictionary As FormatDictionary

        Public Sub New(formatDictionary As FormatDictionary)
            Me._formatDictionary = formatDictionary
        End Sub

        ''' <summary>
        ''' Gets the dictionary that gives the format of each item.
        ''' </summary>
        Public ReadOnly Property FormatDictionary As FormatDictionary
            Get
                Return Me._formatDictionary
            End Get
        End Property

        ''' <summary>
        ''' Gets whether FormatToGraphRepresentation is supported. False for the base class.
        ''' </summary>
        Public Overridable ReadOnly Property SupportsGraphRepresentation As Boolean
            Get
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Formats the items as graphs drawn into the parent element. The base class supports no
        ''' graph representation and throws NotSupportedException; check SupportsGraphRepresentation
        ''' first.
        ''' </summary>
        Public Overridable Function FormatToGraphRepresentation(items As MeasurementItemCollection, culture As CultureInfo, parentElement As FrameworkElement) As FormattedMeasurementItemCollectionForGraphRepresentation
            Throw New NotSupportedException(String.Format(CultureInfo.InvariantCulture, "{0} has no graph representation.", Me.GetType().Name))
        End Function
    End Class
End Namespace
