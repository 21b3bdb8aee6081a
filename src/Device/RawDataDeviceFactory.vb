' Abstract factory: each subclass builds a concrete MeasurementDevice from the given
' MeasurementRawData.
Imports Obdedex.MeasurementFramework.Measurement

Namespace Obdedex.MeasurementFramework.Device

	Public MustInherit Class RawDataDeviceFactory

		Protected Sub New()
		End Sub

		Public MustOverride Function GenerateDeviceFromRawData(ByVal rawData As MeasurementRawData) As MeasurementDevice

	End Class


End Namespace
