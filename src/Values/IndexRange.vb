Imports System.Runtime.Serialization

Namespace Obdedex.MeasurementFramework.Values

<DataContract(Name:="IndexRange", Namespace:="http://schemas.example/MMF/")>
    Public Class IndexRange
        Inherits Range(Of Integer)

        ''' <summary>
        ''' Bounds go straight to the Range(Of Integer) base, which supplies Min and Max; this
        ''' constructor adds no checks of its own.
        ''' </summary>
        Public Sub New(min As Integer, max As Integer)
            MyBase.New(min, max)
        End Sub

        Public Function Count() As Integer
            ' Both ends are inclusive: 3 to 7 counts 5, and Min equal to Max counts 1.
            Return (Max + 1) - Min
        End Function

        Public Overrides Function ToString() As String
            ' With bounds 3 and 7 this gives "3 to 7 (#5)", where the number after # comes from
            ' Count.
            Return String.Format("{0} to {1} (#{2})", Min, Max, Count)
        End Function
    End Class
End Namespace
