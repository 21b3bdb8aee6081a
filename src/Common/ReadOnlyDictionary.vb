Namespace Obdedex.MeasurementFramework.Common

    ''' <summary>
    ''' A read-only view of a dictionary. Changes of the wrapped dictionary show through.
    ''' </summary>
    ''' <typeparam name="TKey">The type of the keys.</typeparam>
    ''' <typeparam name="TValue">The type of the values.</typeparam>
    Public Class ReadOnlyDictionary(Of TKey, TValue)
        Inherits System.Collections.ObjectModel.ReadOnlyDictionary(Of TKey, TValue)

        ''' <summary>
        ''' Wraps the given dictionary.
        ''' </summary>
        ''' <param name="dictionary">The dictionary to wrap.</param>
        Public Sub New(dictionary As IDictionary(Of TKey, TValue))
            MyBase.New(dictionary)
        End Sub

    End Class

End Namespace
