' Wraps a MeasurementId and names FormatForValueOfString as its format type.
Imports Obdedex.MeasurementFramework.Formats

Namespace Obdedex.MeasurementFramework.Values

Public Class ValueOfMeasurementId
        Inherits Value(Of MeasurementId)

        ''' <summary>
        ''' Used by CreateInstanceCore to give Clone a blank instance to fill.
        ''' </summary>
        Public Sub New()
        End Sub

        Public Sub New(data As MeasurementId)
            MyBase.New(data)
        End Sub

        Protected Overrides Function CreateInstanceCore() As ValueBase
            Return New ValueOfMeasurementId
        End Function

        Public Overrides ReadOnly Property FormatType As Type
            Get
                Return GetType(FormatForValueOfString)
            End Get
        End Property
    End Class
End Namespace
