' Stands for a value with no content: its data is an empty string and its format type is
' FormatEmpty.
Imports Obdedex.MeasurementFramework.Formats

Namespace Obdedex.MeasurementFramework.Values

Public Class ValueEmpty
        Inherits ValueBase

        Public Sub New()
            ' An empty string rather than Nothing, so two ValueEmpty instances compare equal
            ' through their data and hash alike.
            MyBase.Data = String.Empty
        End Sub

        Public Overrides ReadOnly Property FormatType As Type
            Get
                Return GetType(FormatEmpty)
            End Get
        End Property

        Protected Overrides Function CreateInstanceCore() As ValueBase
            Return New ValueEmpty
        End Function

        Public Overrides Function Clone() As ValueBase
            Return New ValueEmpty()
        End Function
    End Class
End Namespace
