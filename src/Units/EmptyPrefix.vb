' Provides a prefix whose value comes from EmptyPrefixEnum, kept in a data member so it survives
' serialization. Its name and symbol are read from resource tables by the enum member's name.
Imports System.Runtime.Serialization


Namespace Obdedex.MeasurementFramework.Units
    <DataContract(Name:="EmptyPrefix", [Namespace]:="http://ns.obdedex.de/MMF/")>
    Friend Class EmptyPrefix
        Inherits Prefix

        <DataMember(Name:="Prefix")>
        Private _prefix As EmptyPrefixEnum = EmptyPrefixEnum.None

        Public Overrides ReadOnly Property Factor As Double
            Get
                ' Ten raised to the enum's integer value.
                Return Math.Pow(10, CInt(_prefix))
            End Get
        End Property

        Public Overrides ReadOnly Property Prefix As [Enum]
            Get
                Return _prefix
            End Get
        End Property

        Public Overrides ReadOnly Property PrefixEnumType As Type
            Get
                Return GetType(EmptyPrefixEnum)
            End Get
        End Property

        Public Overrides ReadOnly Property PrefixName As String
            Get
                ' A missing resource entry makes GetString return Nothing, and Trim then throws
                ' NullReferenceException.
                Return My.Resources.EmptyPrefixRessources.ResourceManager.GetString(Prefix.ToString()).Trim()
            End Get
        End Property

        Public Overrides ReadOnly Property PrefixReplacesUnitSymbol As Boolean
            Get
                ' Always False, so ConversionUnitBase.Symbol keeps the unit's own symbol.
                Return False
            End Get
        End Property

        Public Overrides ReadOnly Property PrefixSymbol As String
            Get
                Return My.Resources.EmptyPrefixSymbol.ResourceManager.GetString(Prefix.ToString()).Trim()
            End Get
        End Property

        Public Sub New()
            MyBase.New(EmptyPrefixEnum.None)
        End Sub

        ''' <summary>
        ''' Used by Prefix.GetPrefixForFactor, which creates the prefix through its enum value.
        ''' </summary>
        Public Sub New(prefix As EmptyPrefixEnum)
            MyBase.New(prefix)
            ' Both the base class and the field receive the value, and Prefix and Factor read the
            ' field.
            Me._prefix = prefix
        End Sub

    End Class

End Namespace
