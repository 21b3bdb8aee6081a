Imports System.Collections.Generic

Namespace Obdedex.MeasurementFramework.Types
    ''' <summary>
    ''' Map from a sensor type to the item types it delivers. Each value is a List, so it passes as
    ''' an IList(Of ItemType) to ReadOnlyItemTypesDictionary.Create.
    ''' </summary>
    Public Class ItemTypesDictionary
        Inherits Dictionary(Of SensorType, List(Of ItemType))

    End Class
End Namespace
