' Wraps a SensorType and names FormatForValueOfAbstractType as its format type.
Imports Obdedex.MeasurementFramework.Formats
Imports Obdedex.MeasurementFramework.Types

Namespace Obdedex.MeasurementFramework.Values

Public Class ValueOfSensorType
        Inherits Value(Of SensorType)

        Public Sub New(data As SensorType)
            MyBase.New(data)
        End Sub

        ''' <summary>
        ''' Stores no data; CreateInstanceCore uses this constructor to give Clone a blank instance.
        ''' </summary>
        Public Sub New()
        End Sub

        Protected Overrides Function CreateInstanceCore() As ValueBase
            Return New ValueOfSensorType
        End Function

        Public Overrides ReadOnly Property FormatType As Type
            Get
                Return GetType(FormatForValueOfAbstractType)
            End Get
        End Property
    End Class
End Namespace
