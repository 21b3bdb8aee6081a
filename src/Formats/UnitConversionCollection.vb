' Keeps unit conversions in a collection keyed by the unit of each conversion's first inner unit.
' It also answers which conversions apply to a composite unit by walking that unit's inner units.
' Every insert, set, remove and clear raises UnitConversionChanged with the affected unit. The
' inherited Contains overloads are blocked. Membership is tested through the Boolean default
' indexer instead.
Imports System.Collections.ObjectModel
Imports Obdedex.MeasurementFramework.Units

Namespace Obdedex.MeasurementFramework.Formats

	Public Class UnitConversionChangedEventArgs
		Inherits EventArgs

		''' <summary>
		''' The default lets the parameterless constructor, used when the collection is cleared,
		''' report StandardUnits.Empty rather than Nothing.
		''' </summary>
		Private _originalUnit As AtomUnit = StandardUnits.Empty

		Public Sub New(originalUnit As AtomUnit)
			If originalUnit Is Nothing Then
				Throw New ArgumentNullException("originalUnit")
			End If
			_originalUnit = originalUnit
		End Sub

		Public Sub New()
		End Sub

		Public ReadOnly Property OriginalUnit As AtomUnit
			Get
				Return _originalUnit
			End Get
		End Property

	End Class

	Public Class UnitConversionCollection
		Inherits KeyedCollection(Of AtomUnit, ConversionUnitBase)

		Public Event UnitConversionChanged As EventHandler(Of UnitConversionChangedEventArgs)

		Public Sub New()

		End Sub

		''' <summary>
		''' Have I a conversion for this unit in my collection?
		''' </summary>
		Default Public ReadOnly Property ContainsKey(ByVal unit As AtomUnit) As Boolean
			Get
				' Calls KeyedCollection's Contains by key directly, since the Contains overloads
				' below are shadowed to throw.
				Return MyBase.Contains(unit)
			End Get
		End Property

		''' <summary>
		''' Have I a conversion for this unit as possible part of it in my collection?
		''' </summary>
		Public ReadOnly Property ItemWithKeyThatIsSubpart(ByVal unit As Unit) As ReadOnlyCollection(Of UnitWithExponent)
			Get
				' Nested sub-units reached through GetConversionUnits also end up here, so an
				' empty nested unit throws as well.
				If unit.InnerUnits.Count = 0 Then
					Throw New KeyNotFoundException("No InnerUnits available.")
				End If

				Dim conversionUnits As New List(Of UnitWithExponent)
				For Each u As UnitWithExponent In unit.InnerUnits
					GetConversionUnits(u, conversionUnits)
				Next
				Return New ReadOnlyCollection(Of UnitWithExponent)(conversionUnits)
			End Get
		End Property

		Private Sub GetConversionUnits(
			 ByVal unit As UnitWithExponent,
			 ByVal conversionUnits As List(Of UnitWithExponent))

			' A nested Unit without its own symbol is flattened by recursion. Any other unit is
			' looked up directly as a key.
			Dim subUnit = TryCast(unit.Unit, Unit)
			If subUnit IsNot Nothing AndAlso Not unit.Unit.HasOwnSymbol Then
				conversionUnits.AddRange(
				  Me.ItemWithKeyThatIsSubpart(subUnit))
			Else
				' Me(...) is the Boolean default indexer. A hit is paired with the inner unit's
				' exponent, so a key with exponent 2 yields (its conversion, 2). Units without a
				' conversion are skipped.
				If Me(unit.Unit) Then
					conversionUnits.Add(
					  New UnitWithExponent(MyBase.Item(unit.Unit), unit.Exponent))
				End If
			End If
		End Sub


		Public Shadows Function Contains(ByVal key As AtomUnit) As Boolean
			Throw New NotSupportedException("Use 'ContainsKey' instead.")
		End Function

		Public Shadows Function Contains(ByVal value As ConversionUnitBase) As Boolean
			Throw New NotSupportedException("Use 'ContainsKey' instead.")
		End Function

		Public Sub AddOrSet(ByVal unit As ConversionUnitBase)
			' KeyedCollection.Add rejects a duplicate key, so any existing entry is removed first.
			' Listeners then get a remove event followed by an insert event.
			Dim key As AtomUnit = Me.GetKeyForItem(unit)
			If MyBase.Contains(key) Then
				MyBase.Remove(key)
			End If
			MyBase.Add(unit)
		End Sub

		Public Function ContainsKeyThatIsSubpart(ByVal unit As AtomUnit) As Boolean
			' The type must match Unit exactly, so derived types return False.
			If Not unit.GetType() Is GetType(Unit) Then
				Return False
			End If

			Dim innerUnits As ReadOnlyCollection(Of UnitWithExponent) = DirectCast(unit, Unit).InnerUnits
			If innerUnits.Count = 0 Then
				Return False
			End If

			' Only direct inner units are checked; unlike ItemWithKeyThatIsSubpart, this does not
			' recurse.
			Return innerUnits.Any(Function(u) Me(u.Unit))
		End Function

		Public Shadows Sub RemoveEntriesForOriginalUnit(ByVal originalUnit As AtomUnit)
			' Turns a False result from Remove, meaning an unknown key, into an exception.
			If Not Me.Remove(originalUnit) Then
				Throw New KeyNotFoundException(
				  "Could not remove the key from the collection (remove returned false).")
			End If
		End Sub

		Protected Overrides Sub ClearItems()
			MyBase.ClearItems()
			RaiseEvent UnitConversionChanged(Me, New UnitConversionChangedEventArgs())
		End Sub

		Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal insertedItem As ConversionUnitBase)
			MyBase.InsertItem(index, insertedItem)
			RaiseEvent UnitConversionChanged(Me, New UnitConversionChangedEventArgs(Me.GetKeyForItem(insertedItem)))
		End Sub

		Protected Overrides Sub RemoveItem(ByVal index As Integer)
			' The key is read before removal because the item is gone afterwards.
			Dim key As AtomUnit = Me.GetKeyForItem(MyBase.Item(index))
			MyBase.RemoveItem(index)
			RaiseEvent UnitConversionChanged(Me, New UnitConversionChangedEventArgs(key))
		End Sub

		Protected Overrides Sub SetItem(ByVal index As Integer, ByVal setItem As ConversionUnitBase)
			MyBase.SetItem(index, setItem)
			RaiseEvent UnitConversionChanged(Me, New UnitConversionChangedEventArgs(Me.GetKeyForItem(setItem)))
		End Sub

		Protected Overrides Function GetKeyForItem(ByVal keyedItem As ConversionUnitBase) As AtomUnit
			' The check runs on every key derivation, including each insert and removal.
			ConversionUnitBase.CheckIfUnitCanBeUsedForConversion(keyedItem)
			Return keyedItem.InnerUnits.First.Unit
		End Function

	End Class

End Namespace
