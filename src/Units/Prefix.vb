Imports System.Runtime.Serialization

Namespace Obdedex.MeasurementFramework.Units

    ''' <summary>
    '''     A kind of prefix which helps to represent the value correct.
    ''' </summary>
    <DataContract(Name:="Prefix", Namespace:="http://ns.vendor.example/MMF/")>
    <KnownType(GetType(SIMetricPrefix))>
    <KnownType(GetType(SITimePrefix))>
    Public MustInherit Class Prefix
        Implements IUnitPrefix

        ''' <summary>
        ''' A value of the prefix
        ''' </summary>
        Public MustOverride ReadOnly Property Prefix() As [Enum] Implements IUnitPrefix.Prefix
        ''' <summary>
        ''' The factor of one unit of one prefix instance
        ''' </summary>
        Public MustOverride ReadOnly Property Factor() As Double Implements IUnitPrefix.Factor
        ''' <summary>
        ''' The symbol of the prefix (e.g. mm <> milli meter)
        ''' </summary>
        Public MustOverride ReadOnly Property PrefixSymbol() As String
        ''' <summary>
        ''' The name of the prefix (e.g. milli <> milli meter)
        ''' </summary>
        Public MustOverride ReadOnly Property PrefixName() As String
        ''' <summary>
        ''' Indicates if this prefix represent the complete unit 
        ''' </summary>
        Public MustOverride ReadOnly Property PrefixReplacesUnitSymbol() As Boolean
        ''' <summary>
        ''' Indicates the Enum type of the Prefix
        ''' </summary>
        Public MustOverride ReadOnly Property PrefixEnumType As Type

        ''' <summary>
        ''' Checks if the underlying data is equal to data of the provided prefix
        ''' </summary>
        ''' <param name="left">One of the objects to check</param>
        ''' <param name="right">Other object to check</param>
        ''' <returns>True if values are equal</returns>
        Public Overloads Shared Operator =(left As Prefix, right As Prefix) As Boolean
            ' AndAlso makes CompareTo run only after the enum types match, because Enum.CompareTo
            ' throws for values of different enum types. Factor and PrefixEnumType are read on
            ' both sides either way.
            If left Is Nothing And right Is Nothing Then Return True
            If left Is Nothing Or right Is Nothing Then Return False
            If (left.Factor = right.Factor) And (left.PrefixEnumType Is right.PrefixEnumType) AndAlso left.Prefix.CompareTo(right.Prefix) = 0 Then Return True

            Return False
        End Operator

        ''' <summary>
        ''' Checks if the underlying data is not equal to data of the provided prefix
        ''' </summary>
        ''' <param name="left">One of the objects to check</param>
        ''' <param name="right">Other object to check</param>
        ''' <returns>False if values are equal</returns>
        Public Overloads Shared Operator <>(left As Prefix, right As Prefix) As Boolean
            ' This is defined through = so that the two operators stay consistent.
            If left = right Then Return False
            Return True
        End Operator

        ''' <summary>
        ''' Checks if the underlying data is equal to data of the provided prefix
        ''' </summary>
        ''' <param name="obj">Other prefix to compare</param>
        ''' <returns>True if values are equal</returns>
        Public Overrides Function Equals(obj As Object) As Boolean
            If obj Is Nothing Then Return False
            ' The runtime types must match exactly, not just the shared base class.
            If Not Me.GetType() Is obj.GetType() Then Return False
            If Me = DirectCast(obj, Prefix) Then Return True

            Return False
        End Function

        ''' <summary>
        ''' Retrieves hash of the own value
        ''' </summary>
        ''' <returns>Hash over own value</returns>
        Public Overrides Function GetHashCode() As Integer
            ' Equal prefixes always share the same enum value, so hashing that value alone stays
            ' consistent with Equals.
            Return Me.Prefix.GetHashCode()
        End Function

        ''' <summary>
        ''' Restrict the use of the default ctor.
        ''' </summary>
        Private Sub New()
            ' Derived classes can only chain to the enum constructor, which validates the value.
            Throw New NotSupportedException()
        End Sub

        ''' <summary>
        ''' Protected Ctor, allows the calling of other methods with overriden implementations(e.g. PrefixEnumType)
        ''' </summary>
        ''' <param name="prefix">The prefix(e.g. Micro, Milli ...)</param>
        <CodeAnalysis.SuppressMessage("Microsoft.Usage", "CA2214:DoNotCallOverridableMethodsInConstructors")>
        Protected Sub New(prefix As [Enum])
            ' PrefixEnumType is overridden to return a constant type, so it can be called here
            ' before the derived field is set. Values with no named member, such as an integer
            ' cast to the enum, are rejected.
            If Not [Enum].IsDefined(PrefixEnumType, prefix) Then
                Throw New ArgumentException(String.Format(System.Globalization.CultureInfo.CurrentCulture, "Wrong value ({0}) for type of prefix enum ({1}).", prefix, PrefixEnumType.ToString()), "prefix")
            End If
        End Sub

        ''' <summary>
        ''' Creates an empty valued prefix
        ''' </summary>
        Public Shared Function Empty() As Prefix
            Return New EmptyPrefix
        End Function
        ''' <summary>
        ''' Get an instance of the new prefix used in relation to a ScaleFactor of a Unit instance.
        ''' </summary>
        ''' <param name="externalScaleFactor">ScaleFactor added by the parent unit.</param>
        ''' <returns>New instance of MetricPrefix with applied new.ScaleFactor.</returns>
        ''' <remarks>Creates new MetricPrefix-object, does not change the existing.</remarks>
        Public Function GetPrefixForFactor(externalScaleFactor As Integer) As Prefix
            ' The enum value is treated as an integer step. For example, own value 3 with an
            ' external factor of -3 gives 0.
            Dim ownPrefixValue As Integer = Convert.ToInt32(Me.Prefix)
            Dim sumPrefixValue = externalScaleFactor + ownPrefixValue
            ' Enum.Parse accepts a numeric string even when no member has that value. Undefined
            ' sums fail later, in the constructor called through Activator.
            Dim sumPrefix = [Enum].Parse(Me.PrefixEnumType, CStr(sumPrefixValue))
            ' Each concrete prefix type needs a public constructor that takes its enum. A new
            ' instance is returned, and this one stays unchanged.
            Return DirectCast(Activator.CreateInstance(Me.GetType(), sumPrefix), Prefix)
        End Function

    End Class
End Namespace
