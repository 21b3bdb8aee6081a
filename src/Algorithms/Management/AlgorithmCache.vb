' Keeps algorithm results keyed by ValueOfWave instances in a ConditionalWeakTable. Entries do not
' keep their keys alive, and an entry goes away once its key is garbage collected. The non-generic
' AlgorithmCache fixes the result type to ValueBase.
Imports Obdedex.MeasurementFramework.Values

Namespace Obdedex.MeasurementFramework.Algorithms.Management
Public Class AlgorithmCache : Inherits AlgorithmCache(Of ValueBase)
End Class
Public Class AlgorithmCache(Of T As ValueBase)

    Private ReadOnly _table As Runtime.CompilerServices.ConditionalWeakTable(Of ValueOfWave, T) =
        New Runtime.CompilerServices.ConditionalWeakTable(Of ValueOfWave, T)()

    Public Overridable Sub Add(key As ValueOfWave, result As T)
        If key Is Nothing Then Throw New ArgumentNullException("key")
        If result Is Nothing Then Throw New ArgumentNullException("result")
        ' ConditionalWeakTable.Add throws ArgumentException when the key is already present, so
        ' each wave can be added only once.
        _table.Add(key, result)
    End Sub

    Public Overridable Function TryGetValue(key As ValueOfWave, ByRef result As T) As Boolean
        If key Is Nothing Then Throw New ArgumentNullException("key")
        Return _table.TryGetValue(key, result)
    End Function

    Public Overridable Function Contains(key As ValueOfWave) As Boolean
        ' The out value is thrown away here. A Nothing key is not checked first, so it reaches
        ' ConditionalWeakTable, which throws ArgumentNullException.
        Return _table.TryGetValue(key, Nothing)
    End Function

End Class
End Namespace
