Imports System.Runtime.Serialization

Namespace Obdedex.MeasurementFramework.Units
    ''' <summary>
    '''     MetricPrefix as defined by the metric system: http://en.wikipedia.org/wiki/Metric_prefix
    ''' </summary>
    <DataContract(Name:="SIMetricPrefix", Namespace:="http://ns.vendor.example/MMF/")>
    Public Class SIMetricPrefix
        Inherits Prefix

        ''' <summary>
        ''' The internal value of the prefix.
        ''' </summary>
        <DataMember(Name:="Prefix")>
        Private _prefix As MetricPrefix

        ''' <summary>
        ''' The prefix of the unit (<see cref="MetricPrefix"></see>).
        ''' The value directly determines the factor.
        ''' </summary>
        Public Overrides ReadOnly Property PrefixEnumType As Type
            Get
                Return GetType(MetricPrefix)
            End Get
        End Property
        ''' <summary>
        ''' Enumerator to show name of the magnitude of the prefix.
        ''' </summary>
        Public Overrides ReadOnly Property Prefix() As [Enum]
            Get
                Return Me._prefix
            End Get
        End Property
        ''' <summary>
        ''' The factor of one unit with the prefix.
        ''' </summary>
        Public Overrides ReadOnly Property Factor As Double
            Get
                ' The enum value is the power of ten. A value of 3 gives 1000, and -3 gives 0.001.
                Return 10 ^ Me._prefix
            End Get
        End Property

        Public Overrides ReadOnly Property PrefixSymbol() As String
            Get
                ' The symbol is looked up by member name, so every member needs an entry in
                ' MetricPrefixSymbol. A missing entry returns Nothing, and Trim then throws.
                Return My.Resources.MetricPrefixSymbol.ResourceManager.GetString(Me.Prefix.ToString()).Trim()
            End Get
        End Property

        Public Overrides ReadOnly Property PrefixReplacesUnitSymbol() As Boolean
            Get
                ' Metric prefixes always combine with the unit symbol and never replace it.
                Return False
            End Get
        End Property

        Public Overrides ReadOnly Property PrefixName() As String
            Get
                ' The name is looked up by member name in the MetricPrefix resources and, unlike
                ' the symbol, is not trimmed.
                Return My.Resources.MetricPrefix.ResourceManager.GetString(Me.Prefix.ToString())
            End Get
        End Property

        ''' <summary>
        ''' Creates a new metric prefix calculating the factor by (10 ^ [SiMetricPrefix])
        ''' </summary>
        ''' <param name="siMetricPrefix">The factor will be (10 ^ [SiMetricPrefix] * [unit])</param>
        Public Sub New(siMetricPrefix As MetricPrefix)
            ' The base constructor validates the value before the field is stored.
            MyBase.New(siMetricPrefix)
            Me._prefix = siMetricPrefix
        End Sub

    End Class
End Namespace
