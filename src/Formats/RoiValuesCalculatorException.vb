' A plain Exception subclass with the usual constructors and no data of its own; the Serializable
' attribute and the protected constructor let it be rebuilt from serialized form.
Option Strict On
Option Explicit On
Imports System.Runtime.Serialization

Namespace Obdedex.MeasurementFramework.Formats
<Serializable()>
Public Class RoiValuesCalculatorException
    Inherits Exception

    Public Sub New()
    End Sub

    Public Sub New(message As String)
        MyBase.New(message)
    End Sub

    Public Sub New(message As String, innerException As Exception)
        MyBase.New(message, innerException)
    End Sub

    Protected Sub New(serializationInfo As SerializationInfo, streamingContext As StreamingContext)
        MyBase.New(serializationInfo, streamingContext)
    End Sub
End Class
End Namespace
