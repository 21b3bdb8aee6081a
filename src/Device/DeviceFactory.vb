' Declares the abstract contract for a device factory. It lists concrete identifiers, returns a
' MeasurementDevice for one identifier or all devices at once, and reports its device class,
' device type and DLL versions.
Imports System.Collections.ObjectModel

Namespace Obdedex.MeasurementFramework.Device
    Public MustInherit Class DeviceFactory
        Public MustOverride Function GetIdentifiers() As ReadOnlyCollection(Of DeviceConcreteInformation)
        Public MustOverride Function GetDeviceByIdentifier(ByVal concreteDeviceIdentifier As DeviceConcreteInformation) As MeasurementDevice
        Public MustOverride Function GetAllDevices() As ReadOnlyCollection(Of MeasurementDevice)

        Public MustOverride ReadOnly Property DeviceClassInformation() As Types.DeviceClassType
        Public MustOverride ReadOnly Property DeviceType() As Types.DeviceType
        Public MustOverride ReadOnly Property DllVersion As DllVersionCollection
    End Class
End Namespace
