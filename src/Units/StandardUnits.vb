Namespace Obdedex.MeasurementFramework.Units
    ''' <summary>
    '''     Standard units from metric system: http://en.wikipedia.org/wiki/International_System_of_Units.
    ''' </summary>
    ''' <remarks>The use of other units is not suggested, because it would lead to unexpected behavior.</remarks>
    Public NotInheritable Class StandardUnits

#Region "Constructors"

        ''' <summary>
        ''' This class holds only shared members. The throw also stops creation through reflection.
        ''' </summary>
        Private Sub New()
            Throw New NotSupportedException()
        End Sub

#End Region

#Region "Fundamental units"

        ''' <summary>
        '''     Meter, fundamental unit of length.
        ''' </summary>
        Public Shared ReadOnly Property Meter() As AtomUnit
            Get
                ' Every property returns a new instance, so compare units with = or Equals, not
                ' Is.
                Return New AtomUnit(My.Resources.Strings.Metre, "m")
            End Get
        End Property

        ''' <summary>
        '''     Kilogram, fundamental unit of mass.
        ''' </summary>
        Public Shared ReadOnly Property Kilogram() As AtomUnit
            Get
                ' Kilogram is gram with a kilo prefix, not a unit with symbol "kg". The kilo step
                ' can therefore be moved by the prefix arithmetic in Unit.
                Return New AtomUnit(My.Resources.Strings.Gram, "g", New SIMetricPrefix(MetricPrefix.Kilo))
            End Get
        End Property

        ''' <summary>
        '''     Second, fundamental unit of time.
        ''' </summary>
        Public Shared ReadOnly Property Second() As AtomUnit
            Get
                ' Second carries a time prefix. Unit's metric-prefix handling skips it, and scale
                ' factors on it step through TimePrefix values.
                Return New AtomUnit(My.Resources.Strings.Second, "s", New SITimePrefix(TimePrefix.None))
            End Get
        End Property

        ''' <summary>
        '''     Ampere, fundamental unit of electric current.
        ''' </summary>
        Public Shared ReadOnly Property Ampere() As AtomUnit
            Get
                Return New AtomUnit(My.Resources.Strings.Ampere, "A")
            End Get
        End Property

        ''' <summary>
        '''     Kelvin, fundamental unit of thermodynamic temperature.
        ''' </summary>
        Public Shared ReadOnly Property Kelvin() As AtomUnit
            Get
                Return New AtomUnit(My.Resources.Strings.Kelvin, "K")
            End Get
        End Property

        ''' <summary>
        '''     Candela, fundamental unit of luminous intensity.
        ''' </summary>
        Public Shared ReadOnly Property Candela() As AtomUnit
            Get
                Return New AtomUnit(My.Resources.Strings.Candela, "cd")
            End Get
        End Property

        ''' <summary>
        '''     Mole, fundamental unit of amount of substance.
        ''' </summary>
        Public Shared ReadOnly Property Mole() As AtomUnit
            Get
                Return New AtomUnit(My.Resources.Strings.Mole, "mol")
            End Get
        End Property

#End Region


#Region "SI derived units"

        ''' <summary>
        '''     Hertz, derived SI unit of frequency.
        ''' </summary>
        Public Shared ReadOnly Property Hertz() As Unit
            Get
                ' Hertz has its own symbol, so its inner units are not used to build the symbol.
                Return New Unit(My.Resources.Strings.Hertz, "Hz", {New UnitWithExponent(Second, -1)})
            End Get
        End Property

        ''' <summary>
        '''     Gray, derived SI unit of absorbed dose.
        ''' </summary>
        Public Shared ReadOnly Property Gray() As Unit
            Get
                ' The inner units are m² and s⁻², carried for the scale factor. The symbol is the
                ' own symbol "Gy".
                Return New Unit(My.Resources.Strings.Gray, "Gy", New UnitWithExponent(Meter, 2), New UnitWithExponent(Second, -2))
            End Get
        End Property

        ''' <summary>
        '''     Lux, derived SI unit of luminance. The basic unit is cd/m². 1 Lux = 1 lm/m² = 1 Cd/m² = 1 Candela * Steradian / m²
        ''' </summary>
        Public Shared ReadOnly Property Lux() As Unit
            Get
                ' Steradian is used before its declaration here; shared properties are evaluated
                ' on access, so the order does not matter.
                Return New Unit(My.Resources.Strings.Lux, "lx", New UnitWithExponent(Meter, -2), New UnitWithExponent(Candela), New UnitWithExponent(Steradian))
            End Get
        End Property

        ''' <summary>
        '''     Steradian, derived SI unit of solid Angle.
        ''' </summary>
        Public Shared ReadOnly Property Steradian() As AtomUnit
            Get
                Return New AtomUnit(My.Resources.Strings.Steradian, "sr")
            End Get
        End Property

        ''' <summary>
        '''     Celsius, derived SI unit of temperature.
        ''' </summary>
        ''' <remarks>Be aware when using values in Celsius, the temperature in Kelvin is often needed!</remarks>
        Public Shared ReadOnly Property Celsius() As Unit
            Get
                ' This resolves to the name, symbol and prefix constructor with an empty
                ' inner-unit array. Celsius therefore has no inner units.
                Return New Unit(My.Resources.Strings.Celsius, "°C", New SIMetricPrefix(MetricPrefix.None))
            End Get
        End Property

#End Region

#Region "German Legal Units"

        ''' <summary>
        '''     Newton, derived SI unit of force and weight.
        ''' </summary>
        Public Shared ReadOnly Property Newton() As Unit
            Get
                ' Each access rebuilds the whole chain. Volt builds Watt, which builds Joule,
                ' which builds Newton.
                Dim innerUnits = New List(Of UnitWithExponent)()

                innerUnits.Add(Kilogram.ToUnitWithExponent())
                innerUnits.Add(Meter.ToUnitWithExponent())
                innerUnits.Add(Second.ToUnitWithExponent(-2))

                Return New Unit(My.Resources.Strings.Newton, "N", innerUnits.ToArray())
            End Get
        End Property

        ''' <summary>
        '''     Joule, derived SI unit of energy (e.g. heat).
        ''' </summary>
        Public Shared ReadOnly Property Joule() As Unit
            Get
                Dim innerUnits = New List(Of UnitWithExponent)()

                ' A Unit can be nested as an inner unit because Unit inherits AtomUnit.
                innerUnits.Add(Newton.ToUnitWithExponent())
                innerUnits.Add(Meter.ToUnitWithExponent())

                Return New Unit(My.Resources.Strings.Joule, "J", innerUnits.ToArray())
            End Get
        End Property

        ''' <summary>
        '''     Watt, derived SI unit of power.
        ''' </summary>
        Public Shared ReadOnly Property Watt() As Unit
            Get
                Dim innerUnits = New List(Of UnitWithExponent)()

                innerUnits.Add(Joule.ToUnitWithExponent())
                innerUnits.Add(Second.ToUnitWithExponent(-1))

                Return New Unit(My.Resources.Strings.Watt, "W", innerUnits.ToArray())
            End Get
        End Property

        ''' <summary>
        '''     Volt, derived SI unit of an electric potential difference and electromotive force.
        ''' </summary>
        Public Shared ReadOnly Property Volt() As Unit
            Get
                Dim innerUnits = New List(Of UnitWithExponent)()

                innerUnits.Add(Watt.ToUnitWithExponent())
                innerUnits.Add(Ampere.ToUnitWithExponent(-1))

                Return New Unit(My.Resources.Strings.Volt, "V", innerUnits.ToArray())
            End Get
        End Property

        ''' <summary>
        '''     GrayPerSecond. Gray per second. This unit is used for dose rate usually measured in Gray per hour, day, week or
        '''     year.
        ''' </summary>
        Public Shared ReadOnly Property GrayPerSecond() As Unit
            Get
                Dim innerUnits = New List(Of UnitWithExponent)()

                innerUnits.Add(Gray.ToUnitWithExponent())
                innerUnits.Add(Second.ToUnitWithExponent(-1))

                ' There is no own symbol. The symbol is built as Gray's prefixed symbol, a slash,
                ' then the second's symbol; the exponent -1 adds no superscript.
                Return New Unit(My.Resources.Strings.GrayPerSecond, innerUnits.ToArray())
            End Get
        End Property

#End Region

#Region "Empty Unit"

        ''' <summary>
        '''     Unit for empty value.
        ''' </summary>
        Public Shared ReadOnly Property Empty() As AtomUnit
            Get
                ' The empty symbol makes HasOwnSymbol false for this unit.
                Return New AtomUnit(My.Resources.Strings.Empty, "")
            End Get
        End Property

#End Region

    End Class
End Namespace
