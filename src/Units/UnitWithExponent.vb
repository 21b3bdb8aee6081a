Imports System.Runtime.Serialization

Namespace Obdedex.MeasurementFramework.Units
    ''' <summary>
    '''     Represents unit with exponent(e.g used to represent inner units).
    ''' </summary>
    <DataContract(Name:="UnitWithExponent", Namespace:="http://ns.vendor.example/MMF/")>
    Public Class UnitWithExponent

#Region "Members"

        <DataMember(Name:="Unit")>
        Private _unit As AtomUnit
        ''' <summary>
        ''' The default of 1 serves the one-argument constructor. The DataContractSerializer does
        ''' not run field initializers.
        ''' </summary>
        <DataMember(Name:="Exponent")>
        Private _exponent As Integer = 1

#End Region

#Region "Properties"

        Public ReadOnly Property Unit() As AtomUnit
            Get
                Return Me._unit
            End Get
        End Property

        ''' <summary>
        ''' The setter is private, so the exponent is fixed after construction.
        ''' </summary>
        Public Property Exponent() As Integer
            Get
                Return Me._exponent
            End Get
            Private Set(value As Integer)
                Me._exponent = value
            End Set
        End Property

#End Region

#Region "Constructors"

        ''' <summary>
        '''     Creates a new instance with the given unit and exponent
        ''' </summary>
        ''' <param name="unit">Inner unit, must be a "real" unit (no prefix, no symbol, ...)</param>
        ''' <param name="exponent">Exponent to use</param>
        Public Sub New(unit As AtomUnit, exponent As Integer)
            ' Zero and Nothing are not rejected here. AtomUnit.ToUnitWithExponent is the path that
            ' rejects a zero exponent.
            Me._unit = unit
            Me._exponent = exponent
        End Sub

        ''' <summary>
        '''     Creates a new instance with the given unit and exponent, which defaults to one
        ''' </summary>
        ''' <param name="unit">Inner unit, must be a "real" unit (no prefix, no symbol, ...)</param>
        Public Sub New(unit As AtomUnit)
            Me._unit = unit
        End Sub

        ''' <summary>
        '''     Empty ctor needed for deserialization
        ''' </summary>
        Private Sub New()
        End Sub

#End Region

#Region "Methods"
        Public Overrides Function Equals(obj As Object) As Boolean
            If obj Is Nothing Then Return False
            ' The type must be exactly UnitWithExponent.
            If obj.GetType IsNot GetType(UnitWithExponent) Then Return False
            Dim unitWithExponent As UnitWithExponent = DirectCast(obj, UnitWithExponent)
            ' Units are compared with AtomUnit's =, which compares symbols, not references. And
            ' evaluates both comparisons.
            Return If(Me._unit = unitWithExponent.Unit And Me._exponent = unitWithExponent.Exponent, True, False)
        End Function

        Public Overrides Function GetHashCode() As Integer
            ' Unit must not be Nothing. Its hash follows AtomUnit.GetHashCode.
            Return Me.Unit.GetHashCode Xor Me.Exponent.GetHashCode
        End Function

#End Region

    End Class

End Namespace
