Imports Obdedex.MeasurementFramework.Values

Namespace Obdedex.MeasurementFramework.Algorithms.Management
''' <summary>
''' An algorithm as the item factories see it: any AlgorithmInput in, a ValueBase out.
''' </summary>
Public Interface IAlgorithmBase

    ''' <summary>
    ''' Calculates the result for the input, or Nothing when the algorithm cannot calculate it.
    ''' </summary>
    Function Calculate(input As AlgorithmInput) As ValueBase

    ''' <summary>
    ''' Tells whether the input has the algorithm's input type and is accepted by it.
    ''' </summary>
    Function CanCalculate(input As AlgorithmInput) As Boolean

    ''' <summary>
    ''' Tells whether a calculated value is a valid result; invalid results are marked Faulted.
    ''' </summary>
    Function IsValidResult(value As ValueBase) As Boolean

End Interface
End Namespace
