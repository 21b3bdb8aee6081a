Imports System.Collections.ObjectModel
Imports System.Runtime.Serialization
Imports System.Text

Namespace Obdedex.MeasurementFramework.Units

    ''' <summary>
    '''     Represents an unit consisting of multiple inner units.
    ''' </summary>
    <DataContract(Name:="Unit", Namespace:="http://ns.vendor.example/MMF/")>
    Public Class Unit
        Inherits AtomUnit

#Region "Members"

        ''' <summary>
        '''     The inner units
        ''' </summary>
        <DataMember(Name:="InnerUnits")>
        Private _innerUnits As ReadOnlyCollection(Of UnitWithExponent)

#End Region

#Region "Properties"

        ''' <summary>
        '''     Gets the inner units
        ''' </summary>
        Public ReadOnly Property InnerUnits As ReadOnlyCollection(Of UnitWithExponent)
            Get
                Return Me._innerUnits
            End Get
        End Property

        Public Overrides ReadOnly Property Symbol() As String
            Get
                ' An own symbol always wins. The inner units are used only when the symbol is
                ' Nothing or empty.
                If Me.HasOwnSymbol Then Return MyBase.Symbol
                Return Me.BuildUnitFromInnerUnits()
            End Get
        End Property

        Public Overrides Function SymbolForPrefixAndUnit(scaleFactor As Integer) As String
            ' With an own symbol, the inner units take no part in the prefix either.
            If Me.HasOwnSymbol Then Return MyBase.SymbolForPrefixAndUnit(scaleFactor)
            Return BuildPrefixFromInnerUnits(scaleFactor)
        End Function

#End Region

#Region "Constructors"

        ''' <summary>
        '''     Creates a new instance with only inner units, used to show units like meter/second using inner units.
        ''' </summary>
        ''' <param name="innerUnits">Inner units used for the symbol generation and the complete scale factor.</param>
        Public Sub New(ParamArray innerUnits As UnitWithExponent())
            ' The symbol comes only from the inner units. ToList wraps a new list, so later
            ' changes to the caller's array do not show here.
            MyBase.New(String.Empty, String.Empty)
            Me._innerUnits = New ReadOnlyCollection(Of UnitWithExponent)(innerUnits.ToList())
        End Sub

        ''' <summary>
        '''     Creates a new instance with only inner units, used to show units like milli meter/second using inner units and
        '''     prefix.
        ''' </summary>
        ''' <param name="prefix">Prefix for the unit (e.g. 1/2 )</param>
        ''' <param name="innerUnits">Inner units used for the symbol generation and the complete scale factor.</param>
        Public Sub New(prefix As Prefix, ParamArray innerUnits As UnitWithExponent())
            MyBase.New(String.Empty, String.Empty, prefix)
            Me._innerUnits = New ReadOnlyCollection(Of UnitWithExponent)(innerUnits.ToList())
        End Sub

        ''' <summary>
        '''     Creates a new instance with a prefix and only inner units, used to show units like kilo gray using inner units and
        '''     prefix.
        ''' </summary>
        ''' <param name="name">Name for the unit</param>
        ''' <param name="prefix">Prefix for the unit (e.g. 1/2 )</param>
        ''' <param name="innerUnits">Inner units used for the symbol generation and the complete scale factor.</param>
        Public Sub New(name As String, prefix As Prefix, ParamArray innerUnits As UnitWithExponent())
            MyBase.New(name, String.Empty, prefix)
            Me._innerUnits = New ReadOnlyCollection(Of UnitWithExponent)(innerUnits.ToList())
        End Sub

        ''' <summary>
        '''     Creates a new instance with name and symbol, used to show units like milli meter/second using inner units and
        '''     prefix.
        ''' </summary>
        ''' <param name="name">Name for the unit</param>
        ''' <param name="symbol">Symbol for the unit</param>
        ''' <param name="innerUnits">Inner units used for the symbol generation and the complete scale factor.</param>
        Public Sub New(name As String, symbol As String, ParamArray innerUnits As UnitWithExponent())
            MyBase.New(name, symbol)
            Me._innerUnits = New ReadOnlyCollection(Of UnitWithExponent)(innerUnits.ToList())
        End Sub

        ''' <summary>
        '''     Creates a new instance with name and symbol, used to show units like milli meter/second using inner units and
        '''     prefix.
        ''' </summary>
        ''' <param name="name">Name for the unit</param>
        ''' <param name="innerUnits">Inner units used for the symbol generation and the complete scale factor.</param>
        Public Sub New(name As String, ParamArray innerUnits As UnitWithExponent())
            MyBase.New(name, String.Empty)
            Me._innerUnits = New ReadOnlyCollection(Of UnitWithExponent)(innerUnits.ToList())
        End Sub

        ''' <summary>
        '''     Creates a new instance with name and symbol, used to show units like milli meter/second using inner units and
        '''     prefix.
        ''' </summary>
        ''' <param name="name">Name for the unit</param>
        ''' <param name="symbol">Symbol for the unit</param>
        ''' <param name="prefix">Prefix for the unit (e.g. 1/2 )</param>
        ''' <param name="innerUnits">Inner units used for the symbol generation and the complete scale factor.</param>
        Public Sub New(name As String, symbol As String, prefix As Prefix, ParamArray innerUnits As UnitWithExponent())
            MyBase.New(name, symbol, prefix)
            Me._innerUnits = New ReadOnlyCollection(Of UnitWithExponent)(innerUnits.ToList())
        End Sub

        ''' <summary>
        '''     Empty ctor for deserialization.
        ''' </summary>
        Private Sub New()
        End Sub
#End Region

#Region "Methods"

        ''' <summary>
        '''     Get the symbol for the complete prefix and unit(inner units) with consideration of ScaleFactor eventually.
        ''' </summary>
        ''' <param name="scaleFactor">Scale factor to consider, e.g InnerUnits of an Unit-object</param>
        ''' <remarks>Use this method to generate the complete symbol of a unit with a given "power". Only the prefix of the
        ''' unit can be changed.</remarks>
        Private Function BuildPrefixFromInnerUnits(scaleFactor As Integer) As String
            ' This moves inner prefixes onto the unit's own prefix. For example, with Kilogram and
            ' Second^-2 and no own symbol, the kilo step is taken off the gram and added here.
            Dim newScaleFactor As Integer = scaleFactor + Me.GetInnerPrefixSum()

            ' MyBase here applies the summed factor to the prefix. The overridden Symbol then
            ' supplies the symbol built from the inner units.
            Return MyBase.SymbolForPrefixAndUnit(newScaleFactor)
        End Function

        ''' <summary>
        ''' Sum of the prefixes that the symbol built from the inner units takes off them and shows
        ''' on the unit's own prefix (the numeric format reads it too).
        ''' </summary>
        Friend Function GetInnerPrefixSum() As Integer
            Dim newScaleFactor As Integer = 0

            For Each uWe In Me._innerUnits
                ' This condition must match the one in GetSymbol. Otherwise a prefix would be
                ' counted twice or lost. Squared units and time prefixes keep their prefix on the
                ' inner symbol.
                If uWe.Exponent = 1 AndAlso uWe.Unit.Prefix.GetType Is GetType(SIMetricPrefix) Then
                    newScaleFactor += Convert.ToInt32(uWe.Unit.Prefix.Prefix)
                End If
            Next
            Return newScaleFactor
        End Function

        ''' <summary>
        '''     Get the symbol for the complete unit(inner units).
        ''' </summary>
        ''' <returns>The symbol of the unit used by inner units</returns>
        ''' <remarks>Use this method to generate the complete symbol of a unit with a given "power". </remarks>
        Private Function BuildUnitFromInnerUnits() As String
            ' A Unit with neither an own symbol nor inner units has no symbol to show.
            If Me._innerUnits.Count = 0 Then Throw New UnitException("Symbol can not be build, no inner units available!")

            Dim sb As New StringBuilder

            ' Inner units appear in list order. Each negative exponent gets its own slash, so
            ' Meter, Second^-1 and Ampere^-1 give the meter symbol, "/" and the second symbol,
            ' then "/" and the ampere symbol.
            For Each uWe In Me._innerUnits
                AddFraction(uWe, sb)
                sb.Append(GetSymbol(uWe))
                AddExponent(uWe, sb)
            Next

            Return sb.ToString
        End Function

        ''' <summary>
        '''     Adds the exponent to the symbol
        ''' </summary>
        ''' <param name="unitWithExp">Unit with exponent</param>
        ''' <param name="s">The symbol to extend</param>
        Private Shared Sub AddExponent(unitWithExp As UnitWithExponent, s As StringBuilder)
            ' Exponents 1 and -1 get no superscript. AddFraction has already shown the sign, so only
            ' the magnitude is passed on. GetRawSuperscriptNumber accepts only 0 to 9, and any
            ' other magnitude reaching it throws UnitException.
            If unitWithExp.Exponent > 1 OrElse unitWithExp.Exponent < -1 Then
                s.Append(GetRawSuperscriptNumber(Math.Abs(unitWithExp.Exponent)))
            End If
        End Sub

        ''' <summary>
        '''     In case exponent is negative, show a fraction of the whole. e.g. "1/cm"
        ''' </summary>
        ''' <param name="unitWithExp">Unit with an exponent</param>
        ''' <param name="s">The symbol to extend</param>
        Private Shared Sub AddFraction(unitWithExp As UnitWithExponent, s As StringBuilder)
            ' Only a slash is added here. The exponent's magnitude is handled by AddExponent.
            If unitWithExp.Exponent < 0 Then
                s.Append("/")
            End If
        End Sub

        ''' <summary>
        '''     For metric prefixes (m, g, s) fetches the correct symbol
        '''     For all other unit types fetches the name of the inner unit
        ''' </summary>
        ''' <param name="unitWithExp">Unit with an exponent</param>
        Private Shared Function GetSymbol(unitWithExp As UnitWithExponent) As String
            ' This must match the condition in BuildPrefixFromInnerUnits, which adds the prefix
            ' step that this call removes.
            If unitWithExp.Exponent = 1 AndAlso unitWithExp.Unit.Prefix.GetType Is GetType(SIMetricPrefix) Then
                Return unitWithExp.Unit.SymbolForPrefixAndUnit(NegativeScaleFactorOfPrefix(unitWithExp))
            End If

            Return unitWithExp.Unit.SymbolForPrefixAndUnit()
        End Function

        ''' <summary>
        '''     Inverts the value of prefix
        ''' </summary>
        ''' <param name="unitWith">prefix</param>
        ''' <returns>negative value of prefix of unit</returns>
        Private Shared Function NegativeScaleFactorOfPrefix(unitWith As UnitWithExponent) As Integer
            ' Adding this to the prefix's own value gives 0, so the inner symbol is shown without
            ' its prefix.
            Return -1 * Convert.ToInt32(unitWith.Unit.Prefix.Prefix)
        End Function

        ''' <summary>
        '''     Helper method to just get the symbol, not the exponent character(¹,... for excel usage), does not needed if users
        '''     enter single units.
        ''' </summary>
        ''' <param name="exponent">The exponent to show</param>
        ''' <returns>Symbol of the exponent.</returns>
        Private Shared Function GetRawSuperscriptNumber(exponent As Integer) As String
            Select Case exponent
                Case +1
                    Return "¹"
                Case +2
                    Return "²"
                Case +3
                    Return "³"
                Case +4
                    Return "⁴"
                Case +5
                    Return "⁵"
                Case +6
                    Return "⁶"
                Case +7
                    Return "⁷"
                Case +8
                    Return "⁸"
                Case +9
                    Return "⁹"
                Case 0
                    Return "⁰"
                Case Else
                    Throw New UnitException("Symbol can not be build. Exponent is not supported: " & exponent, New NotSupportedException)
            End Select
        End Function

#End Region

    End Class

End Namespace
