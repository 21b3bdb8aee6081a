' Exception type for range errors, offering the standard constructors, including the protected one
' that lets a serialized instance be rebuilt, as its Serializable attribute needs.
Namespace Obdedex.MeasurementFramework.Formats
<Serializable>
Public Class RangeException
    Inherits Exception

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(message As String)
        MyBase.New(message)
    End Sub

    Public Sub New(message As String, innerException As Exception)
        MyBase.New(message, innerException)
    End Sub

    Protected Sub New(serializationInfo As Runtime.Serialization.SerializationInfo, streamingContext As Runtime.Serialization.StreamingContext)
        MyBase.New(serializationInfo, streamingContext)
    End Sub

End Class
End Namespace
