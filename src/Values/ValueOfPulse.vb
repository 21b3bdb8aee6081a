' Wraps PulseData together with a unit and names FormatForValueOfString as its format type. The
' constructors that take a unit fix the precision at three significant digits.
Imports Obdedex.MeasurementFramework.Formats
Imports Obdedex.MeasurementFramework.Units

Namespace Obdedex.MeasurementFramework.Values

Public Class ValueOfPulse
        Inherits ValueWithPrecisionAndUnit(Of PulseData)

        Private Const StandardSignificantDigits As Integer = 3

        ''' <summary>
        ''' Passes no precision or unit to the base, unlike the other two constructors.
        ''' </summary>
        Public Sub New()
        End Sub

        Public Sub New(unit As AtomUnit)
            MyBase.New(StandardSignificantDigits, unit)
        End Sub

        Public Sub New(data As PulseData, unit As AtomUnit)
            MyBase.New(data, StandardSignificantDigits, unit)
        End Sub

        Protected Overrides Function CreateInstanceCore() As ValueBase
            Return New ValueOfPulse()
        End Function

        Public Overrides ReadOnly Property FormatType As Type
            Get
                Return GetType(FormatForValueOfString)
            End Get
        End Property
    End Class
End Namespace
