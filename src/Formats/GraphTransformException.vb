' Exception for graph transform failures, with the usual message, inner-exception and
' serialization constructors.
Namespace Obdedex.MeasurementFramework.Formats
<Serializable()>
Public Class GraphTransformException
    Inherits Exception

    Public Sub New()
    End Sub

    Public Sub New(message As String)
        MyBase.New(message)
    End Sub

    Public Sub New(message As String, innerException As Exception)
        MyBase.New(message, innerException)
    End Sub

    ''' <summary>
    ''' Rebuilds the exception from serialized data, matching the Serializable attribute on the
    ''' class.
    ''' </summary>
    Protected Sub New(serializationInfo As System.Runtime.Serialization.SerializationInfo, streamingContext As System.Runtime.Serialization.StreamingContext)
        MyBase.New(serializationInfo, streamingContext)
    End Sub
End Class
End Namespace
