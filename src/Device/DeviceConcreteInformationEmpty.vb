' Supplies the empty variant of concrete device information, where any two instances of this exact
' type compare equal.
Imports System.Runtime.Serialization

Namespace Obdedex.MeasurementFramework.Device
    ''' <summary>
    ''' Represents an empty concrete device information
    ''' </summary>
    <DataContract(Name:="DeviceConcreteInformationEmpty", Namespace:="http://ns.obdedex.de/MMF/")>
    Public Class DeviceConcreteInformationEmpty
        Inherits DeviceConcreteInformation

        Public Overrides Function Equals(obj As Object) As Boolean
            If obj Is Nothing Then Return False
            ' Requires an exact type match, so an object of a derived type is never equal to this
            ' one.
            If Not obj.[GetType]() Is GetType(DeviceConcreteInformationEmpty) Then Return False
            Return True
        End Function

        Public Overrides Function GetHashCode() As Integer
            ' A constant hash keeps equal instances hashing alike, because Equals treats every
            ' instance of this type as the same.
            Return 42
        End Function

    End Class
End Namespace
