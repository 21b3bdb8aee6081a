Imports System.Runtime.Serialization

Namespace Obdedex.MeasurementFramework.Types
    ''' <summary>
    ''' The class of a device (for example a dosimeter or a thermometer), as reported by a device
    ''' factory. The contract name and namespace fix the serialized form.
    ''' </summary>
    <DataContract(Name:="DeviceClassType", [Namespace]:="http://ns.obdedex.de/MMF/")>
    Public Class DeviceClassType
        Inherits AbstractType

        Public Sub New(ByVal id As Guid, ByVal labelResource As LabelResource)
            MyBase.New(id, labelResource)
        End Sub

    End Class
End Namespace
