Imports Obdedex.MeasurementFramework
Imports Obdedex.MeasurementFramework.Formats
Imports Obdedex.MeasurementFramework.Units
Imports Obdedex.BuildingBlocks.Serializator

Namespace Obdedex.MeasurementFramework.Values
''' <summary>
''' A <see cref="ValueWithPrecisionAndUnit(Of T)"/> is a <see cref="ValueWithPrecision(Of T)"/> that has a specific amount of digits.
''' Every instance of a class thats inherits from <see cref="ValueWithPrecisionAndUnit(Of T)"/> has this additional property,
''' because of that it stores the number of significant digits too.
''' </summary>
''' <typeparam name="T">Templated type for the <see cref="Value(Of T)"/></typeparam>
Public MustInherit Class ValueWithPrecisionAndUnit(Of T)
    Inherits ValueWithPrecision(Of T)
    Implements IHaveAUnit

    ''' <summary>
    ''' Starts as StandardUnits.Empty, so instances built without a unit never hold Nothing.
    ''' </summary>
    Private WithEvents _unit As AtomUnit = StandardUnits.Empty

    Public Property Unit() As AtomUnit Implements IHaveAUnit.Unit
        Get
            Return _unit
        End Get
        Protected Set(value As AtomUnit)
            _unit = value
        End Set
    End Property

    ''' <summary>
    ''' Creates a new instance of <c>ValueWithPrecisionAndUnit(Of T)</c> with no value and with an infinite number of
    ''' significant numbers. Additionally there is an empty <see cref="Unit"/>.
    ''' </summary>
    Protected Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Creates a new instance of <c>ValueWithPrecisionAndUnit(Of T)</c> with no value and with a specific number of
    ''' significant numbers. You have to pass an additional <see cref="Unit"/> meta information.
    ''' </summary>
    ''' <param name="significantDigits">Contains the number of significant digits this <see cref="ValueWithPrecisionAndUnit(Of T)"/> shall use.</param>
    ''' <param name="unit">The <see cref="Unit"/> where the value is measured in</param>
    Protected Sub New(ByVal significantDigits As Integer, ByVal unit As AtomUnit)
        ' The base constructor validates the digit count before the unit is checked.
        MyBase.New(significantDigits)
        Init(unit)
    End Sub

    ''' <summary>
    ''' Creates a new instance of <c>ValueWithPrecisionAndUnit(Of T)</c> with a value and a specific number of
    ''' significant numbers. Additionally there is an empty <see cref="Unit"/> given over as meta information.
    ''' </summary>
    ''' <param name="data">Contains the value suited for this <see cref="ValueWithPrecisionAndUnit(Of T)"/>.</param>
    ''' <param name="significantDigits">Contains the number of significant digits this <see cref="ValueWithPrecisionAndUnit(Of T)"/> shall use.</param>
    ''' <param name="unit">The <see cref="Unit"/> where the value is measured in</param>
    Protected Sub New(ByVal data As T, ByVal significantDigits As Integer, ByVal unit As AtomUnit)
        MyBase.New(data, significantDigits)
        Init(unit)
    End Sub

    <Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Design", "CA1062:Validate arguments of public methods", MessageId:="0")>
    Protected Overrides Sub AddToWriteDictionary(dictionary As XmlElementDictionary)
        MyBase.AddToWriteDictionary(dictionary)
        ' The XML key is the property name through NameOf, so renaming Unit changes the stored
        ' key.
        dictionary.Add(NameOf(Unit), Unit)
    End Sub

    <Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Design", "CA1062:Validate arguments of public methods", MessageId:="0")>
    Protected Overrides Sub HandleReadDictionary(dictionary As XmlElementDictionary)
        MyBase.HandleReadDictionary(dictionary)
        ' A missing key keeps the current unit: StandardUnits.Empty or the one passed to the
        ' constructor.
        If dictionary.ContainsKey(NameOf(Unit)) Then
            Unit = CType(dictionary(NameOf(Unit)), AtomUnit)
        End If
    End Sub

    Private Sub Init(ByVal unit As AtomUnit)
        ' Nothing is rejected. Pass StandardUnits.Empty for a value without a unit.
        If unit Is Nothing Then Throw New ArgumentNullException(NameOf(unit))
        _unit = unit
    End Sub

    ''' <summary>
    ''' Clones the actual instance of this <see cref="ValueWithPrecisionAndUnit(Of T)"/> with the same type of value 
    ''' and they are of the same significant numbers and they have the same <see cref="Unit"/>.
    ''' </summary>
    ''' <returns>A new instance of a <see cref="ValueWithPrecisionAndUnit(Of T)"/> with same value, same significant digits and same unit.</returns>
    Public Overrides Function Clone() As ValueBase
        Dim clonedValue As ValueWithPrecisionAndUnit(Of T) = CType(MyBase.Clone(), ValueWithPrecisionAndUnit(Of T))
        ' The clone shares the same AtomUnit instance. The unit is not copied.
        clonedValue.Unit = Me.Unit
        Return clonedValue
    End Function
End Class
End Namespace
