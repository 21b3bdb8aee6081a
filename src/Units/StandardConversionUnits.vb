' Offers ready-made conversion units as shared properties. Every read builds a new instance, so
' callers never share one.
Namespace Obdedex.MeasurementFramework.Units

    Public NotInheritable Class StandardConversionUnits

        Private Sub New()
        End Sub

        Public Shared ReadOnly Property SecondToMinute As InnerUnitPrefixConversionUnit
            Get
                ' Factor 1 leaves the scaling to the time prefix, which ConversionUnitBase.Factor
                ' multiplies in.
                Return New InnerUnitPrefixConversionUnit("Second", "s", 1, 0, New SITimePrefix(TimePrefix.Minute), StandardUnits.Second)
            End Get
        End Property

        Public Shared ReadOnly Property SecondToHour As InnerUnitPrefixConversionUnit
            Get
                Return New InnerUnitPrefixConversionUnit("Second", "s", 1, 0, New SITimePrefix(TimePrefix.Hour), StandardUnits.Second)
            End Get
        End Property

        Public Shared ReadOnly Property Rad As ConversionUnit
            Get
                ' Gray to rad: with a prefix factor of 1, 2 Gy gives 2·100 + 0 = 200.
                Return New ConversionUnit("Rad", "rad", 100, 0, New SIMetricPrefix(MetricPrefix.None), StandardUnits.Gray)
            End Get
        End Property

        Public Shared ReadOnly Property Röntgen As ConversionUnit
            Get
                Return New ConversionUnit("Röntgen", "R", 114.155, 0, New SIMetricPrefix(MetricPrefix.None), StandardUnits.Gray)
            End Get
        End Property

        Public Shared ReadOnly Property Sievert As ConversionUnit
            Get
                Return New ConversionUnit("Sievert", "Sv", 1, 0, New SIMetricPrefix(MetricPrefix.None), StandardUnits.Gray)
            End Get
        End Property

        Public Shared ReadOnly Property Celsius As ConversionUnit
            Get
                ' Kelvin to Celsius: with a prefix factor of 1, 300 K gives 300·1.0 − 273.15 =
                ' 26.85.
                Return New ConversionUnit("Celsius", "°C", 1.0, -273.15, New SIMetricPrefix(MetricPrefix.None), StandardUnits.Kelvin)
            End Get
        End Property

        Public Shared ReadOnly Property Fahrenheit As ConversionUnit
            Get
                ' Kelvin to Fahrenheit: with a prefix factor of 1, 300 K gives 300·1.8 − 459.67 =
                ' 80.33.
                Return New ConversionUnit("Fahrenheit", "°F", 1.8, -459.67, New SIMetricPrefix(MetricPrefix.None), StandardUnits.Kelvin)
            End Get
        End Property

        Public Shared ReadOnly Property Empty As ConversionUnit
            Get
                ' With a prefix factor of 1, factor 1 and summand 0 leave the number unchanged.
                Return New ConversionUnit("", "", 1.0, 0, New SIMetricPrefix(MetricPrefix.None), StandardUnits.Empty)
            End Get
        End Property

    End Class

End Namespace
