Imports System.ComponentModel
Imports System.Globalization
Imports System.Text

Namespace Obdedex.MeasurementFramework.Formats

    ''' <summary>
    ''' This class represents a formatted MeasurementItem which can be represented as 
    ''' Strings.
    ''' </summary>
    Public Class FormattedMeasurementItemForStringRepresentation
        Inherits FormattedMeasurementItem

        Public Const PropertyNameValue As String = "Value"
        Private _value As String
        Public Const PropertyNameUnit As String = "Unit"
        Private _unit As String

        ''' <summary>
        ''' Initializes a new instance of the <see cref="FormattedMeasurementItemForStringRepresentation" /> class.
        ''' </summary>
        ''' <param name="format">The format to be used for formatting.</param>
        ''' <param name="item">The measurement item.</param>
        ''' <param name="culture">The culture.</param>
        Public Sub New(format As Format,
                       item As Measurement.MeasurementItem,
                       culture As CultureInfo)
            MyBase.New(format, item, culture)
            ' Both start empty rather than Nothing, so ToString and bindings never see Nothing
            ' before a formatter fills them in.
            _value = String.Empty
            _unit = String.Empty
        End Sub


        ''' <summary>
        ''' Produces "&lt;long item label&gt; (&lt;sensor&gt;, &lt;device&gt;): &lt;value&gt;
        ''' &lt;unit&gt;". While both are still empty it ends in ": " followed by a space.
        ''' </summary>
        Public Overrides Function ToString() As String
            Dim sb As New StringBuilder
            sb.Append(MyBase.ToString)
            sb.Append(": ")
            sb.Append(Value)
            sb.Append(" ")
            sb.Append(Unit)
            Return sb.ToString
        End Function

        ''' <summary>
        ''' Gets or sets the Value of the string representation
        ''' </summary>
        ''' <value>
        ''' The Value of the string representation
        ''' </value>
        Public Property Value() As String
            Get
                Return _value
            End Get
            Set(AValue As String)
                _value = AValue
                ' PropertyChanged is raised on every assignment, even when the text is unchanged.
                OnPropertyChanged(New PropertyChangedEventArgs(PropertyNameValue))
            End Set
        End Property

        ''' <summary>
        ''' Gets or sets the unit.
        ''' </summary>
        ''' <value>
        ''' The unit.
        ''' </value>
        Public Property Unit() As String
            Get
                Return _unit
            End Get
            Set(AValue As String)
                _unit = AValue
                OnPropertyChanged(New PropertyChangedEventArgs(PropertyNameUnit))
            End Set
        End Property
    End Class
End Namespace
