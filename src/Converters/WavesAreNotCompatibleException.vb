' Declares a serializable exception type with the usual message and inner-exception constructors,
' all forwarding straight to Exception.
Imports System.Runtime.Serialization

Namespace Obdedex.MeasurementFramework.Converters
    <Serializable()>
    Public Class WavesAreNotCompatibleException
        Inherits Exception

        Public Sub New()
            MyBase.New()
        End Sub
        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub
        Public Sub New(ByVal message As String, ByVal innerException As Exception)
            MyBase.New(message, innerException)
        End Sub

        ''' <summary>
        ''' Needed so the Serializable type can be restored from serialized data.
        ''' </summary>
        Protected Sub New(serializationInfo As SerializationInfo, streamingContext As StreamingContext)
            MyBase.New(serializationInfo, streamingContext)
        End Sub
    End Class
End Namespace
