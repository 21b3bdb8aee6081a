Imports System.Runtime.Serialization

Namespace Obdedex.MeasurementFramework.Types
    ''' <summary>
    ''' A group of item types (wave, flag, hardware, ...). The contract name and namespace fix the
    ''' serialized form.
    ''' </summary>
    <DataContract(Name:="ItemTypeCategory", [Namespace]:="http://ns.obdedex.de/MMF/")>
    Public Class ItemTypeCategory
        Inherits AbstractType

        Public Sub New(ByVal id As Guid, ByVal labelResource As LabelResource)
            MyBase.New(id, labelResource)
        End Sub

    End Class
End Namespace
