Namespace Obdedex.MeasurementFramework.Common

    ''' <summary>
    ''' The names and namespaces the resolver writes into and reads from serialized type names.
    ''' </summary>
    Partial Public Class ContractResolver

        ''' <summary>
        ''' The data contract namespace of the framework's own types. Types of the standard
        ''' assemblies are written into it with a name relative to <see cref="NamespaceMMFRoot"/>.
        ''' </summary>
        Private Const [Namespace] As String = "http://ns.obdedex.de/MMF/"

        ''' <summary>
        ''' The root namespace that is cut off the full names of known types and added again on
        ''' reading (with a "." in between).
        ''' </summary>
        Private Const NamespaceMMFRoot As String = "Obdedex.MeasurementFramework"

        ''' <summary>
        ''' The postfix of the CLR name of a generic type with one argument (e.g. List`1).
        ''' </summary>
        Private Const OneArgumentGenericNamePostfix As String = "`1"

        ''' <summary>
        ''' The word between a generic type and its argument in a written type name.
        ''' </summary>
        Private Const TypeName_Of As String = "Of"

        ''' <summary>
        ''' The word before the assembly of the generic argument in a written type name.
        ''' </summary>
        Private Const TypeName_In As String = "In"

        ''' <summary>
        ''' The full name of the core library (the assembly of Object). Generic arguments from it
        ''' are written without their assembly.
        ''' </summary>
        Private Shared ReadOnly AssemblyName_Mscorlib As String = GetType(Object).Assembly.GetName().FullName

    End Class

End Namespace
