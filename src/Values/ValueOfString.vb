' Holds a text value, names FormatForValueOfString as its format type and supplies its own type
' through the base class's instance-creation hook.
Imports Obdedex.MeasurementFramework.Formats
Namespace Obdedex.MeasurementFramework.Values

''' <summary>
''' ValueOfString stores a text.
''' </summary>
Public Class ValueOfString
    Inherits Value(Of String)

    ''' <summary>
    ''' Returns a new empty instance of this concrete type for base-class code that needs one.
    ''' </summary>
    Protected Overrides Function CreateInstanceCore() As ValueBase
        Return New ValueOfString()
    End Function

#Region "Format"
    Public Overrides ReadOnly Property FormatType() As Type
        Get
            Return GetType(FormatForValueOfString)
        End Get
    End Property
#End Region

    Public Sub New()
    End Sub

    Public Sub New(ByVal data As String)
        MyBase.New(data)
    End Sub

End Class
End Namespace
