' Wraps a Boolean value and names FormatForValueOfBoolean as its format type.
Imports Obdedex.MeasurementFramework.Formats

Namespace Obdedex.MeasurementFramework.Values

Public Class ValueOfBoolean
        Inherits Value(Of Boolean)

        <System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Design", "CA1065:DoNotRaiseExceptionsInUnexpectedLocations")>
        Public Overrides ReadOnly Property FormatType As Type
            Get
                Return GetType(FormatForValueOfBoolean)
            End Get
        End Property

        Public Sub New(data As Boolean)
            MyBase.New(data)
        End Sub

        ''' <summary>
        ''' Leaves Data at Nothing, which the typed Data property reads back as False.
        ''' </summary>
        Public Sub New()
        End Sub

        Protected Overrides Function CreateInstanceCore() As ValueBase
            ' Clone replaces the False passed here, because it sets the copied data right
            ' afterwards.
            Return New ValueOfBoolean(False)
        End Function
    End Class
End Namespace
