' Wraps a TimeIntervalData with the significant digits and the AtomUnit passed on to
' ValueWithPrecisionAndUnit, and names FormatForValueOfTimeInterval as its format type.
Imports Obdedex.MeasurementFramework.Units
Imports Obdedex.MeasurementFramework.Formats

Namespace Obdedex.MeasurementFramework.Values

Public Class ValueOfTimeInterval
        Inherits ValueWithPrecisionAndUnit(Of TimeIntervalData)

        Protected Overrides Function CreateInstanceCore() As ValueBase
            ' Uses the parameterless constructor, so no precision or unit is passed.
            Return New ValueOfTimeInterval()
        End Function

        Public Sub New(data As TimeIntervalData, significantDigits As Integer, unit As AtomUnit)
            MyBase.New(data, significantDigits, unit)
        End Sub

        Public Sub New(significantDigits As Integer, unit As AtomUnit)
            ' Sets precision and unit but leaves the interval unset.
            MyBase.New(significantDigits, unit)
        End Sub

        Public Sub New()
        End Sub

        Public Overrides ReadOnly Property FormatType As Type
            Get
                Return GetType(FormatForValueOfTimeInterval)
            End Get
        End Property
    End Class
End Namespace
