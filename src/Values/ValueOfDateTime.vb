' Wraps a Date value and names FormatForValueOfDateTime as its format type.
Imports Obdedex.MeasurementFramework.Formats

Namespace Obdedex.MeasurementFramework.Values

Public Class ValueOfDateTime
        Inherits Value(Of Date)

        Protected Overrides Function CreateInstanceCore() As ValueBase
            ' Clone fills this blank instance with the source's date.
            Return New ValueOfDateTime
        End Function

        Public Overrides ReadOnly Property FormatType As Type
            Get
                Return GetType(FormatForValueOfDateTime)
            End Get
        End Property
        ''' <summary>
        ''' No data is stored, so the typed Data reads back as the default Date.
        ''' </summary>
        Public Sub New()
            MyBase.New()
        End Sub

        Public Sub New(dateTime As Date)
            MyBase.New(dateTime)
        End Sub
    End Class
End Namespace
