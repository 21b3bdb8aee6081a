' Wraps a Double with the significant digits and the AtomUnit passed on to
' ValueWithPrecisionAndUnit, and names FormatForValueOfNumeric as its format type.
Imports Obdedex.MeasurementFramework.Units
Imports Obdedex.MeasurementFramework.Formats

Namespace Obdedex.MeasurementFramework.Values

Public Class ValueOfDouble
        Inherits ValueWithPrecisionAndUnit(Of Double)

        Public Overrides ReadOnly Property FormatType As Type
            Get
                Return GetType(FormatForValueOfNumeric)
            End Get
        End Property

        Public Sub New(data As Double, significantDigits As Integer, unit As AtomUnit)
            MyBase.New(data, significantDigits, unit)
        End Sub

        Public Sub New(significantDigits As Integer, unit As AtomUnit)
            ' Sets precision and unit but no data.
            MyBase.New(significantDigits, unit)
        End Sub

        Public Sub New()
        End Sub

        Protected Overrides Function CreateInstanceCore() As ValueBase
            ' Uses the parameterless constructor, so no precision or unit is passed.
            Return New ValueOfDouble()
        End Function
    End Class
End Namespace
