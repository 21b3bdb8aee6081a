' Base for units that convert values of exactly one atom unit linearly, as value·Factor + Summand.
' ConvertValue picks the path: a value whose unit equals that atom unit goes to the subclass's
' ConvertOneUnit, and a compound unit containing it goes to ConvertNestedUnit. Anything else comes
' back unchanged. Subclasses build the nested result with GetUnits, which swaps the atom unit for
' this unit and reports the exponent it had.
Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports System.Linq
Imports System.Runtime.Serialization


Namespace Obdedex.MeasurementFramework.Units

    Public MustInherit Class ConversionUnitBase
        Inherits Unit

        <DataMember(Name:="Factor")>
        Private _factor As Double = 1.0
        <DataMember(Name:="Summand")>
        Private _summand As Double = 0.0

        Protected MustOverride Function ConvertNestedUnit(valueOfDouble As Values.ValueOfDouble) As Values.ValueOfDouble
        Protected MustOverride Function ConvertOneUnit(valueOfDouble As Values.ValueOfDouble) As Values.ValueOfDouble

        Public Sub New(name As String, symbol As String, factor As Double, summand As Double, prefix As Prefix, innerUnit As AtomUnit)
            MyBase.New(name, symbol, prefix, innerUnit.ToUnitWithExponent())
            _factor = factor
            _summand = summand
            ' Runs after the base constructor has stored the inner unit. It throws
            ' ArgumentException unless there is exactly one inner unit with exponent 1.
            CheckIfUnitCanBeUsedForConversion(Me)
        End Sub

        Protected ReadOnly Property ConversionUnit As AtomUnit
            Get
                Return Me.InnerUnits.First().Unit
            End Get
        End Property

        ''' <summary>
        ''' The stored factor scaled by the prefix; for example, 2 with a prefix factor of 1000
        ''' gives 2000.
        ''' </summary>
        Public ReadOnly Property Factor As Double
            Get
                Return _factor * Me.Prefix.Factor
            End Get
        End Property

        Public ReadOnly Property Summand As Double
            Get
                Return _summand
            End Get
        End Property

        Public Overrides ReadOnly Property Symbol As String
            Get
                If Me.Prefix.PrefixReplacesUnitSymbol Then
                    Return Me.Prefix.PrefixSymbol
                Else
                    Return MyBase.Symbol
                End If
            End Get
        End Property

        Friend Shared Sub CheckIfUnitCanBeUsedForConversion(unitToCheck As ConversionUnitBase)
            If unitToCheck.InnerUnits.Count = 0 Then Throw New ArgumentException(My.Resources.Strings.UnitConversionCollection_Check_InnerUnitsNotSet, "unit")
            If unitToCheck.InnerUnits.Count > 1 Then Throw New ArgumentException(My.Resources.Strings.UnitConversionCollection_Check_OnlyOneInnerUnit, "unit")
            If unitToCheck.InnerUnits.First().Exponent <> 1 Then Throw New ArgumentException(My.Resources.Strings.UnitConversionCollection_Check_InnerUnitExponent, "unit")
        End Sub

        Public Function ConvertValue(value As Values.ValueOfDouble) As Values.ValueOfDouble
            ' The direct match is checked before the nested one.
            If ConversionUnit = value.Unit Then
                Return ConvertOneUnit(value)
            ElseIf ValuesInnerUnitsContainConversionUnit(value) Then
                Return ConvertNestedUnit(value)
            End If
            Return value
        End Function

        Private Function ValuesInnerUnitsContainConversionUnit(value As Values.ValueOfDouble) As Boolean
            ' A value whose unit is not a compound Unit cannot contain the atom unit, so it is
            ' left unconverted.
            Dim valueUnit As Unit = TryCast(value.Unit, Unit)
            If valueUnit Is Nothing Then Return False

            Return valueUnit.InnerUnits.Any(Function(i) i.Unit = Me.InnerUnits.First().Unit)
        End Function

        Protected Function GetUnits(value As Values.ValueOfDouble) As UnitResult
            ' Expects value.Unit to be a Unit, which ConvertValue has checked before it reaches
            ' ConvertNestedUnit.
            Dim oldUnits As ReadOnlyCollection(Of UnitWithExponent) = TryCast(value.Unit, Unit).InnerUnits
            Dim newUnits As New List(Of UnitWithExponent)
            Dim newExponent As Integer = CreateNewUnitsAndGetExponent(oldUnits, newUnits)
            Return New UnitResult() With {.Exponent = newExponent, .Units = newUnits}
        End Function

        ''' <summary>
        ''' Copies the units in order, replacing the conversion unit with this unit at the same
        ''' exponent. For m·s^-2 with conversion unit s, the list becomes m^1, this^-2 and -2 is
        ''' returned. With no match the result is 0.
        ''' </summary>
        Protected Function CreateNewUnitsAndGetExponent(originalUnits As ReadOnlyCollection(Of UnitWithExponent), newUnits As List(Of UnitWithExponent)) As Integer
			Dim newExponent As Integer
			For Each i As UnitWithExponent In originalUnits
				If i.Unit = Me.ConversionUnit Then
					newExponent = i.Exponent
					newUnits.Add(New UnitWithExponent(Me, newExponent))
				Else
					newUnits.Add(i)
				End If
			Next
			Return newExponent
		End Function

		Protected Class UnitResult

            Public Property Units As List(Of UnitWithExponent)
            Public Property Exponent As Integer

        End Class

    End Class

End Namespace
