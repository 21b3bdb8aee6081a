' Holds an ordered array of values of one ValueBase type for algorithms that take several items,
' exposing only its count and indexed read access.
Imports Obdedex.MeasurementFramework.Measurement
Imports Obdedex.MeasurementFramework.Types
Imports Obdedex.MeasurementFramework.Values

Namespace Obdedex.MeasurementFramework.Algorithms.Management
Public Class SeveralItemsAlgorithmInput(Of T As ValueBase)
    Inherits AlgorithmInput

    Private _values As T()

    Public ReadOnly Property Count As Integer
        Get
            Return Me._values.Count
        End Get
    End Property

    ''' <summary>
    ''' Indices outside 0 to Count - 1 throw from the array access.
    ''' </summary>
    Default Public ReadOnly Property item(index As Integer) As T
        Get
            Return Me._values(index)
        End Get
    End Property

    Sub New(ParamArray values As T())
        Me._values = values
    End Sub
End Class

End Namespace
