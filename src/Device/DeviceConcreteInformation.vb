Imports System.Runtime.Serialization

Namespace Obdedex.MeasurementFramework.Device
    ''' <summary>
    ''' Contains a concrete device information
    ''' </summary>
    ''' <remarks>
    ''' Supports a empty information.
    ''' </remarks>
    <DataContract(Name:="DeviceConcreteInformation", Namespace:="http://ns.obdedex.de/MMF/")>
    Public MustInherit Class DeviceConcreteInformation

        ''' <summary>
        ''' Returns an instance of a empty information.
        ''' </summary>
        Public Shared Function Empty() As DeviceConcreteInformation
            ' Create a new instance of newest implementation
            Return New DeviceConcreteInformationEmpty
        End Function

        ''' <summary>
        ''' Both members are abstract so every subclass defines its own equality; equal instances
        ''' must return equal hash codes, or hashed lookups miss them.
        ''' </summary>
        Public MustOverride Overrides Function GetHashCode() As Integer

        Public Overrides MustOverride Function Equals(obj As Object) As Boolean


    End Class
End Namespace
