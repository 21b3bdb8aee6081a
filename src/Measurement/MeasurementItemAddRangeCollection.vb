' Abstract observable collection of measurement items with range adding; subclasses decide how
' items are matched, added one at a time during a range add, and located for replacement.
Namespace Obdedex.MeasurementFramework.Measurement

    Public MustInherit Class MeasurementItemAddRangeCollection
        Inherits Common.ObservableCollectionAddRange(Of MeasurementItem)

        Public MustOverride Overrides Function ContainsItem(newItem As MeasurementItem) As Boolean
        Protected MustOverride Overrides Sub AddRangeItem(newItem As MeasurementItem)
        Public MustOverride Overrides Function IndexOfItem(itemToReplace As MeasurementItem) As Integer

    End Class

End Namespace
