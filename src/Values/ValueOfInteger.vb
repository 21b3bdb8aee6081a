' Wraps an Integer value and names FormatForValueOfString as its format type.
Imports Obdedex.MeasurementFramework.Formats

Namespace Obdedex.MeasurementFramework.Values

Public Class ValueOfInteger
        Inherits Value(Of Integer)

        Public Overrides ReadOnly Property FormatType As Type
            Get
                Return GetType(FormatForValueOfString)
            End Get
        End Property

        Public Sub New(data As Integer)
            MyBase.New(data)
        End Sub

        ''' <summary>
        ''' Stores no data, so the typed Data reads back as 0.
        ''' </summary>
        Public Sub New()
        End Sub

        Protected Overrides Function CreateInstanceCore() As ValueBase
            Return New ValueOfInteger()
        End Function
    End Class
End Namespace
