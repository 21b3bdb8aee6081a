' Converts numeric values into the unit chosen for display, and reports changes to the
' unit-conversion settings as a single recalculation event. The instance ConvertToDisplayUnit
' tries, in order, the format's own DisplayUnit, then a conversion registered for the value's
' exact unit, then conversions keyed by parts of a compound unit, which the shared overload
' applies one after another. If none of these match, the value is returned as it is. The handler
' hooked in the constructor stays attached until Dispose.
Imports System.Collections.ObjectModel
Imports Obdedex.LogWrapper
Imports Obdedex.MeasurementFramework.Formats
Imports Obdedex.MeasurementFramework.Values

Namespace Obdedex.MeasurementFramework.Obdedex.MeasurementFramework.Formats
    Public Class DisplayUnitConverter
        Implements IDisposable

        Public Event ValueAndUnitRecalculationNeeded As EventHandler(Of EventArgs)


        Private ReadOnly _format As FormatForValueOfNumeric
        Private _unitConversions As UnitConversionCollection
        Private _isDisposed As Boolean

        Public Sub New(format As FormatForValueOfNumeric, unitConversions As UnitConversionCollection)
            Me._unitConversions = unitConversions
            Me._format = format

            ' Hooks the given collection's change event; a null collection fails here with a
            ' NullReferenceException.
            AddHandler _unitConversions.UnitConversionChanged, AddressOf OnUnitConversionUnitChanged
        End Sub

        Private Sub OnUnitConversionUnitChanged(sender As Object, e As UnitConversionChangedEventArgs)
            ' The original sender is passed on, but the conversion details in e are not.
            RaiseEvent ValueAndUnitRecalculationNeeded(sender, New EventArgs())
        End Sub

        Friend Shared Function ConvertToDisplayUnit(inputValue As Values.ValueOfDouble, conversionUnits As ReadOnlyCollection(Of Units.UnitWithExponent)) As Values.ValueOfDouble
            ' A value whose unit has its own symbol comes back as the same instance, unconverted.
            If inputValue.Unit.HasOwnSymbol Then
                Return inputValue
            End If

            ' Conversions run on the clone, each one's output feeding the next; an empty list
            ' returns the clone unchanged.
            Dim value As ValueOfDouble = inputValue.Clone


            For Each conversionUnit In conversionUnits
                Dim converter = TryCast(conversionUnit.Unit, Units.ConversionUnitBase)
                If converter IsNot Nothing Then
                    value = converter.ConvertValue(value)
                Else
                    Throw New NotSupportedException(String.Format("Unit is no Conversion-Unit: {0}", conversionUnit))
                End If
            Next

            Return value
        End Function

        Public Function ConvertToDisplayUnit(inputValue As Values.ValueOfDouble) As Values.ValueOfDouble
            ' Compared by Equals with the shared Empty conversion unit.
            If Not _format.DisplayUnit.Equals(Units.StandardConversionUnits.Empty) Then
                Return _format.DisplayUnit.ConvertValue(inputValue)
            End If
            If _unitConversions(inputValue.Unit) Then
                Return _unitConversions.Item(inputValue.Unit).ConvertValue(inputValue)
            End If
            ' Falls back to conversions keyed by parts of the value's unit, applied through the
            ' shared overload in the order the collection returns them.
            If _unitConversions.ContainsKeyThatIsSubpart(inputValue.Unit) Then
                Return ConvertToDisplayUnit(inputValue, _unitConversions.ItemWithKeyThatIsSubpart(CType(inputValue.Unit, Units.Unit)))
            End If

            Return inputValue
        End Function


        Public Shared Function GetUnitsFromDisplayUnit(displayUnits As IEnumerable(Of Units.UnitWithExponent), unit As Units.AtomUnit) As List(Of Units.UnitWithExponent)
            Dim returnValue As New List(Of Units.UnitWithExponent)
            For Each displayUnit In displayUnits
                ' This is an exact type test, so subclasses of Units.Unit are skipped; a display
                ' unit is added once per matching inner unit and can appear more than once.
                If displayUnit.Unit.GetType() Is GetType(Units.Unit) Then
                    Dim unitWithOwnSymbol = DirectCast(displayUnit.Unit, Units.Unit)

                    For Each innerUnit In unitWithOwnSymbol.InnerUnits
                        If innerUnit.Unit = unit Then
                            returnValue.Add(displayUnit)
                        End If
                    Next
                End If
            Next

            Return returnValue
        End Function


        Protected Overridable Sub Dispose(disposing As Boolean)
            If Not Me._isDisposed Then
                If disposing Then
                    RemoveHandler _unitConversions.UnitConversionChanged, AddressOf OnUnitConversionUnitChanged
                    ' Replacing the collection with an empty one drops the reference to the
                    ' caller's collection.
                    _unitConversions = New UnitConversionCollection()
                End If
            End If
            ' Set whether or not disposing is True, so any later call, including Dispose(True),
            ' skips the unhooking.
            _isDisposed = True
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
    End Class
End Namespace
