' Wraps an ItemType and names FormatForValueOfString as its format type.
Imports Obdedex.MeasurementFramework.Formats
Imports Obdedex.MeasurementFramework.Types

Namespace Obdedex.MeasurementFramework.Values

Public Class ValueOfItemType
        Inherits Value(Of ItemType)

        Public Sub New(data As ItemType)
            MyBase.New(data)
        End Sub

        ''' <summary>
        ''' Stores no data; CreateInstanceCore uses this constructor to give Clone a blank instance.
        ''' </summary>
        Public Sub New()
        End Sub

        Protected Overrides Function CreateInstanceCore() As ValueBase
            Return New ValueOfItemType
        End Function

        Public Overrides ReadOnly Property FormatType As Type
            Get
                Return GetType(FormatForValueOfString)
            End Get
        End Property
    End Class
End Namespace
