Imports Obdedex.BuildingBlocks.Serializator
Imports Obdedex.MeasurementFramework
Imports Obdedex.MeasurementFramework.Formats

Namespace Obdedex.MeasurementFramework.Values
''' <summary>
''' A <see cref="ValueWithPrecision(Of T)"/> is a <see cref="Value(Of T)"/> that has a specific amount of digits.
''' Every instance of a class thats inherits from <see cref="ValueWithPrecision(Of T)"/> has this additional property,
''' because of that it stores the number of significant digits too.
''' </summary>
''' <typeparam name="T">Templated type for the <see cref="Value(Of T)"/></typeparam>
Public MustInherit Class ValueWithPrecision(Of T)
    Inherits Value(Of T)

    ''' <summary>
    ''' Integer.MaxValue stands for an unlimited number of significant digits when no count is
    ''' given.
    ''' </summary>
    Private _significantDigits As Integer = Integer.MaxValue


    ''' <summary>
    ''' Gets the significant digits for this <see cref="ValueWithPrecision(Of T)"/>.
    ''' </summary>
    ''' <value>Integer value that represents the significant digits for this value.</value>
    Public Property SignificantDigits() As Integer
        Get
            Return _significantDigits
        End Get
        Protected Set(value As Integer)
            _significantDigits = value
        End Set
    End Property

    ''' <summary>
    ''' Creates a new instance of <c>ValueWithPrecision(Of T)</c> with no value and with an infinite number of 
    ''' significant numbers.
    ''' </summary>
    Protected Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Creates a new instance of <c>ValueWithPrecision(Of T)</c> with no value and with a specific number of
    ''' significant numbers.
    ''' </summary>
    ''' <param name="significantDigits">Contains the number of significant digits this <see cref="ValueWithPrecision(Of T)"/> shall use.</param>
    Protected Sub New(ByVal significantDigits As Integer)
        MyBase.New()
        Init(significantDigits)
    End Sub

    ''' <summary>
    ''' Creates a new instance of <c>ValueWithPrecision(Of T)</c> with a value and a specific number of
    ''' significant numbers.
    ''' </summary>
    ''' <param name="data">Contains the value suited for this <see cref="ValueWithPrecision(Of T)"/>.</param>
    ''' <param name="significantDigits">Contains the number of significant digits this <see cref="ValueWithPrecision(Of T)"/> shall use.</param>
    Protected Sub New(data As T, significantDigits As Integer)
        MyBase.New(data)
        Init(significantDigits)
    End Sub

    Private Sub Init(ByVal newSignificantDigits As Integer)
        ' Zero and negative counts are rejected, so 1 is the smallest accepted value.
        If newSignificantDigits <= 0 Then Throw New ArgumentException(My.Resources.Strings.ValueWithPrecision_Init_SignificantDigitsMustNotSmaller1, NameOf(newSignificantDigits))
        _significantDigits = newSignificantDigits
    End Sub

    <Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Design", "CA1062:Validate arguments of public methods", MessageId:="0")>
    Protected Overrides Sub AddToWriteDictionary(dictionary As XmlElementDictionary)
        MyBase.AddToWriteDictionary(dictionary)
        ' The XML key is the property name through NameOf. Renaming the property changes the key,
        ' and stored files then no longer supply it.
        dictionary.Add(NameOf(SignificantDigits), SignificantDigits)
    End Sub

    <Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Design", "CA1062:Validate arguments of public methods", MessageId:="0")>
    Protected Overrides Sub HandleReadDictionary(dictionary As XmlElementDictionary)
        MyBase.HandleReadDictionary(dictionary)
        ' A missing key keeps the current count, which is Integer.MaxValue for instances built
        ' without one.
        If dictionary.ContainsKey(NameOf(SignificantDigits)) Then
            SignificantDigits = CInt(dictionary(NameOf(SignificantDigits)))
        End If
    End Sub

    ''' <summary>
    ''' Clones the actual instance of this <see cref="ValueWithPrecision(Of T)"/> with the same type of value  and 
    ''' they are of the same significant numbers.
    ''' </summary>
    ''' <returns>A new instance of a <see cref="ValueWithPrecision(Of T)"/> with same value and same significant digits.</returns>
    Public Overrides Function Clone() As ValueBase
        Dim clonedValue As ValueWithPrecision(Of T) = DirectCast(MyBase.Clone(), ValueWithPrecision(Of T))
        ' The digit count is copied explicitly onto the clone returned by the base class.
        clonedValue.SignificantDigits = Me.SignificantDigits
        Return clonedValue
    End Function
End Class
End Namespace
