Imports System.Runtime.Serialization

Namespace Obdedex.MeasurementFramework.Types
    ''' <summary>
    ''' The kind of device an item was measured with. The contract name and namespace fix the
    ''' serialized form.
    ''' </summary>
    <DataContract(Name:="DeviceType", [Namespace]:="http://ns.obdedex.de/MMF/")>
    Public Class DeviceType
        Inherits AbstractType

        Public Sub New(ByVal id As Guid, ByVal labelResource As LabelResource)
            MyBase.New(id, labelResource)
        End Sub

        ''' <summary>
        ''' Each call builds a new instance with the same fixed id, so two results are never the
        ''' same reference.
        ''' </summary>
        Public Shared Function Empty() As DeviceType
            Dim labels As New LabelResourceManager(GetType(LabelResource))

            Return New DeviceType(New Guid("C4A1F6D2-7E38-4B95-8D0C-1A6B3E9F5D27"), labels.LabelResource("DeviceEmpty"))
        End Function

    End Class
End Namespace
