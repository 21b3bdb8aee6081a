' Exception type for format errors, with only the standard constructors. Inside this namespace, an
' unqualified FormatException refers to this class rather than to System.FormatException.
Namespace Obdedex.MeasurementFramework.Formats
<Serializable>
Public Class FormatException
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
