' Exception for unit errors with the usual constructor set, including the protected one that
' rebuilds an instance from serialized data.
Namespace Obdedex.MeasurementFramework.Units

    <Serializable()>
    Public Class UnitException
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
        ''' Needed together with the Serializable attribute so that a serialized instance can be
        ''' restored.
        ''' </summary>
        Protected Sub New(serializationInfo As Runtime.Serialization.SerializationInfo, streamingContext As Runtime.Serialization.StreamingContext)
            MyBase.New(serializationInfo, streamingContext)
        End Sub

    End Class

End Namespace
