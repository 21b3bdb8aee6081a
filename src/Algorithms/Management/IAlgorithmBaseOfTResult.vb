Imports Obdedex.MeasurementFramework.Values

Namespace Obdedex.MeasurementFramework.Algorithms.Management
''' <summary>
''' An algorithm whose results are of the type TResult.
''' </summary>
Public Interface IAlgorithmBase(Of TResult As ValueBase)
    Inherits IAlgorithmBase

    ''' <summary>
    ''' Tells whether a result of the algorithm's own result type is valid.
    ''' </summary>
    Function IsValidResultInternal(value As TResult) As Boolean

End Interface
End Namespace
