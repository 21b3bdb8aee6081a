Imports System.Runtime.CompilerServices

Namespace Obdedex.MeasurementFramework.Common

    ''' <summary>
    ''' Extensions of <see cref="Type"/>.
    ''' </summary>
    Public Module TypeExtensions

        ''' <summary>
        ''' Tells whether the type or one of its base types is a construction of the given open generic
        ''' type, e.g. ValueOfDouble for <c>GetType(ValueWithPrecisionAndUnit(Of ))</c>.
        ''' </summary>
        ''' <param name="type">The type to check.</param>
        ''' <param name="generic">The open generic type (a type definition such as <c>GetType(List(Of ))</c>).</param>
        ''' <returns>True when the type or a base type is built from the generic type.</returns>
        <Extension>
        Public Function IsSubclassOfRawGeneric(type As Type, generic As Type) As Boolean
            Dim current As Type = type
            While current IsNot Nothing AndAlso current IsNot GetType(Object)
                Dim raw As Type = If(current.IsGenericType, current.GetGenericTypeDefinition(), current)
                If raw Is generic Then Return True
                current = current.BaseType
            End While
            Return False
        End Function

    End Module

End Namespace
