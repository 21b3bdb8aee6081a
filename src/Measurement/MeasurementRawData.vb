Imports System.IO

Namespace Obdedex.MeasurementFramework.Measurement
''' <summary>
''' Contains the raw data of a <see cref="MeasurementItem"/> as <see cref="MemoryStream"/>.
''' Additional properties (Type of container, content-type) still need to be specified.
''' </summary>
Public MustInherit Class MeasurementRawData

    ''' <summary>
    ''' Returns a <see cref="MemoryStream"/> containing the raw data.
    ''' </summary>
    Public MustOverride ReadOnly Property Stream As MemoryStream
End Class

''' <summary>
''' Declares no members, so there is nothing to call on it.
''' </summary>
Public Class MeasurementRawDataHandler
End Class
End Namespace
