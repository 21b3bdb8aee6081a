' Defines a sensor type as an AbstractType with a Guid and a label resource, serialized through a
' data contract.
Imports System.Diagnostics.CodeAnalysis
Imports System.Runtime.Serialization

Namespace Obdedex.MeasurementFramework.Types
    <DataContract(Name:="SensorType", [Namespace]:="http://ns.obdedex.de/MMF/")>
    Public Class SensorType
        Inherits AbstractType

        Public Sub New(ByVal id As Guid, ByVal labelResource As LabelResource)
            MyBase.New(id, labelResource)
        End Sub

        ''' <summary>
        ''' Builds a new instance on each call, and its Guid differs from the one
        ''' StandardSensorTypes.EmptySensor uses.
        ''' </summary>
        Public Shared Function Empty() As SensorType
            Dim labels As New LabelResourceManager(GetType(LabelResource))

            Return New SensorType(New Guid("EC3EBE91-366B-4966-AA67-8200DE279B9D"), labels.LabelResource("SensorEmpty"))
        End Function

    End Class
End Namespace
