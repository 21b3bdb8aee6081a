Imports System.Runtime.Serialization

Namespace Obdedex.MeasurementFramework.Units

    ''' <summary>
    '''     But time prefixes have different bases than just 10.
    '''     So there is a need for a special TimePrefix.
    ''' </summary>
    <DataContract(Name:="SITimePrefix", Namespace:="http://ns.vendor.example/MMF/")>
    Public Class SITimePrefix
        Inherits Prefix

        ''' <summary>
        ''' Internal value of the prefix.
        ''' </summary>
        <DataMember(Name:="Prefix")>
        Private _prefix As TimePrefix

        ''' <summary>
        ''' The prefix of the unit (<see cref="TimePrefix"></see>).
        ''' The value directly determines the factor or replaces the whole unit symbol.
        ''' </summary>
        Public Overrides ReadOnly Property PrefixEnumType As Type
            Get
                Return GetType(TimePrefix)
            End Get
        End Property

        Public Overrides ReadOnly Property Prefix() As [Enum]
            Get
                Return Me._prefix
            End Get
        End Property
        ''' <summary>
        '''     The Factor of the Instance of the TimePrefix
        ''' </summary>
        ''' <value>The factor of prefix instance based on value</value>
        Public Overrides ReadOnly Property Factor() As Double
            Get
                ' Zero and negative values are powers of ten; positive values are the factor
                ' itself. For example, -3 gives 0.001, and a positive value n gives n.
                Return If(Me._prefix <= 0, 10 ^ Me._prefix, CType(Me._prefix, Integer))
            End Get
        End Property

        Public Overrides ReadOnly Property PrefixName() As String
            Get
                ' The name is looked up by member name, so every TimePrefix member needs an entry
                ' in the TimePrefix resources.
                Return My.Resources.TimePrefix.ResourceManager.GetString(Me.Prefix.ToString())
            End Get
        End Property

        Public Overrides ReadOnly Property PrefixSymbol() As String
            Get
                ' The symbol is looked up by member name in TimePrefixSymbol. Unlike the metric
                ' symbol, it is not trimmed.
                Return My.Resources.TimePrefixSymbol.ResourceManager.GetString(Me.Prefix.ToString())
            End Get
        End Property
        ''' <summary>
        ''' Indicates if the prefix represents the whole unit. In this case there is no need for the unit to have own symbol.
        ''' </summary>
        ''' <remarks>This is needed because Plank time unit
        ''' is named second as the whole unit but has numerically different value than other prefixes with the same term</remarks>
        Public Overrides ReadOnly Property PrefixReplacesUnitSymbol() As Boolean
            Get
                ' Positive values stand for a whole unit, so their symbol replaces the unit
                ' symbol. PlankUnits replaces it too, whatever its value.
                If Me._prefix > 0 Then Return True
                If Me._prefix = TimePrefix.PlankUnits Then Return True
                Return False
            End Get
        End Property

        ''' <summary>
        '''     New timePrefix, which uses values which are not only based on 10.
        ''' </summary>
        ''' <param name="timePrefix">The factor will be ([timePrefix] * [unit])</param>
        Public Sub New(timePrefix As TimePrefix)
            ' The base constructor validates the value against TimePrefix before the field is
            ' stored.
            MyBase.New(timePrefix)
            Me._prefix = timePrefix
        End Sub
    End Class
End Namespace
