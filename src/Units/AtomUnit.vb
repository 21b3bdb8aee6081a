Imports System.Runtime.Serialization

Namespace Obdedex.MeasurementFramework.Units

    ''' <summary>
    '''     Represents an unit of any kind of size.
    ''' </summary>
    ''' <remarks>Use this as base class for other Units.</remarks>
    <DataContract(Name:="AtomUnit", Namespace:="http://ns.vendor.example/MMF/")>
    Public Class AtomUnit

#Region "Members"

        ' These two members MUST be called to something different from the property.
        ' Otherwise DataMember attribute will not be recognized.

        ''' <summary>
        '''     Name for unit
        ''' </summary>
        <DataMember(Name:="Name")>
        Private _name As String

        ''' <summary>
        '''     Symbol of the Unit
        ''' </summary>
        <DataMember(Name:="Symbol")>
        Private _symbol As String

        ''' <summary>
        '''     With this prefix unit can be weaken o enhanced
        ''' </summary>
        <DataMember(Name:="Prefix")>
        Private WithEvents _prefix As Prefix
#End Region

#Region "Properties"
        ''' <summary>
        '''     Name of the Unit
        ''' </summary>
        Public ReadOnly Property Name() As String
            Get
                Return Me._name
            End Get
        End Property

        ''' <summary>
        '''     Symbol of the Unit
        ''' </summary>
        Public Overridable ReadOnly Property Symbol() As String
            Get
                Return Me._symbol
            End Get
        End Property
        ''' <summary>
        '''     Shows if a AtomUnit has an own symbol.
        ''' </summary>
        Public ReadOnly Property HasOwnSymbol As Boolean
            Get
                ' Nothing and the empty string both count as no own symbol. In that case a Unit
                ' builds its symbol from its inner units.
                Return Not String.IsNullOrEmpty(Me._symbol)
            End Get
        End Property

        ''' <summary>
        '''     Prefix of the Unit, indicates if the value is weaken or enhanced
        ''' </summary>
        Public ReadOnly Property Prefix() As Prefix
            Get
                Return Me._prefix
            End Get
        End Property

#End Region

#Region "Constructors"

        ''' <summary>
        '''     Create a new instance of units
        ''' </summary>
        ''' <param name="name">Name of the unit</param>
        ''' <param name="symbol">Symbol of the unit</param>
        ''' <param name="prefix">Prefix for the unit (e.g. kilo)</param>
        Public Sub New(name As String, symbol As String, prefix As Prefix)
            Me._name = name
            Me._symbol = symbol
            Me._prefix = prefix
        End Sub

        ''' <summary>
        '''     Create a new instance of a unit without a prefix
        ''' </summary>
        ''' <param name="name">Name of the unit</param>
        ''' <param name="symbol">Symbol of the unit</param>
        Public Sub New(name As String, symbol As String)
            ' A missing prefix becomes the metric None prefix rather than Nothing.
            ' SymbolForPrefixAndUnit and GetHashCode read Prefix without a null check.
            Me._name = name
            Me._symbol = symbol
            Me._prefix = New SIMetricPrefix(MetricPrefix.None)
        End Sub

        ''' <summary>
        '''     Default Ctor needed for serialization of WaveData
        ''' </summary>
        Protected Sub New()

        End Sub
#End Region
#Region "Methods"

        ''' <summary>
        ''' Creates a unit with the exponent 1 (the common one).
        ''' </summary>
        ''' <returns>This unit with the exponent 1</returns>
        Public Function ToUnitWithExponent() As UnitWithExponent
            ' The one-argument UnitWithExponent constructor leaves the exponent at its default of
            ' 1.
            Return New UnitWithExponent(Me)
        End Function
        ''' <summary>
        ''' Creates a unit with a particular exponent
        ''' </summary>
        ''' <param name="exponent">The exponent to use</param>
        ''' <returns>This unit with the specified exponent</returns>
        ''' <exception cref="ArgumentException">The exponent is zero</exception>
        Public Function ToUnitWithExponent(exponent As Integer) As UnitWithExponent
            ' A zero exponent is rejected here. The UnitWithExponent constructor itself does not
            ' check for zero.
            If exponent = 0 Then Throw New ArgumentException(My.Resources.Strings.AtomUnit_ToUnitWithExponent_ExponentMustNotZero, "exponent")
            Return New UnitWithExponent(Me, exponent)
        End Function

        ''' <summary>
        '''     Checks equality of the object
        ''' </summary>
        ''' <param name="left">The one object to check</param>
        ''' <param name="right">Other object to check</param>
        ''' <returns>True if object is equal, false if not</returns>
        Public Overloads Shared Operator =(left As AtomUnit, right As AtomUnit) As Boolean
            ' Only the combined prefix-and-unit symbols are compared; names are ignored. Two units
            ' with different names but the same prefix symbol and unit symbol are equal. For a
            ' Unit without its own symbol, the symbol built from its inner units is compared.
            If left Is Nothing And right Is Nothing Then Return True
            If left Is Nothing Or right Is Nothing Then Return False
            If left.SymbolForPrefixAndUnit() = right.SymbolForPrefixAndUnit() Then Return True

            Return False
        End Operator

        ''' <summary>
        '''     Negation of the equality of the object.
        ''' </summary>
        ''' <param name="left">The one object to check</param>
        ''' <param name="right">Other object to check</param>
        ''' <returns>True, if objects are not equal. Otherwise false.</returns>
        Public Overloads Shared Operator <>(left As AtomUnit, right As AtomUnit) As Boolean
            ' This is defined through = so that the two operators can never disagree.
            If left = right Then Return False
            Return True
        End Operator

        ''' <summary>
        '''     Compare the object with another using the visual basic equality (=) Operator
        ''' </summary>
        ''' <param name="obj">Other Object to check</param>
        ''' <returns>True, if objects are equal. Otherwise false.</returns>
        Public Overrides Function Equals(obj As Object) As Boolean
            If obj Is Nothing Then Return False
            ' The runtime types must match exactly. An AtomUnit and a Unit with the same symbol
            ' are equal under = but not under Equals.
            If Not obj.GetType() Is Me.GetType() Then Return False
            If Me = CType(obj, AtomUnit) Then Return True
            Return False
        End Function

        ''' <summary>
        '''     Generates the hash code of the object
        ''' </summary>
        ''' <returns>The generate hash code</returns>
        Public Overrides Function GetHashCode() As Integer
            ' Prefix must not be Nothing. For a Unit without its own symbol, Symbol is built from
            ' the inner units and throws UnitException when there are none.
            Return Me.Prefix.GetHashCode() Xor Me.Symbol.GetHashCode
        End Function

        ''' <summary>
        '''     Returns the symbol of the unit with consideration of a ScaleFactor eventually.
        ''' </summary>
        ''' <param name="scaleFactor">Scale factor to consider, e.g InnerUnits of an Unit-object</param>
        ''' <remarks>Use this method to generate the complete symbol of a unit with a given "power".
        ''' This could be relevant e.g. for InnerUnits. So only the prefix of the unit can be changed.</remarks>
        Public Overridable Function SymbolForPrefixAndUnit(scaleFactor As Integer) As String
            ' The scale factor is added to the prefix's enum value. The sum must be a defined
            ' member of that prefix enum, or the new prefix's constructor rejects it.
            Dim innerPrefix = Me.Prefix.GetPrefixForFactor(scaleFactor)

            ' Some prefixes stand for the whole unit, for example time prefixes with a positive
            ' value. Then the unit symbol is dropped.
            If innerPrefix.PrefixReplacesUnitSymbol Then
                Return innerPrefix.PrefixSymbol
            End If

            ' The prefix symbol goes in front of the unit symbol. For Kilogram this gives the kilo
            ' symbol followed by "g".
            Return innerPrefix.PrefixSymbol & Me.Symbol
        End Function
        ''' <summary>
        '''     Returns the symbol of the unit with consideration of a ScaleFactor eventually.
        ''' </summary>
        ''' <returns>Prefix with symbol with scale factor zero</returns>
        ''' <remarks>Use this method to generate the complete symbol of a unit with a given "power".
        ''' This could be relevant e.g. for InnerUnits. So only the prefix of the unit can be changed.</remarks>
        Public Function SymbolForPrefixAndUnit() As String
            ' A scale factor of 0 keeps the unit's own prefix unchanged.
            Return SymbolForPrefixAndUnit(0)
        End Function

#End Region

    End Class

End Namespace
