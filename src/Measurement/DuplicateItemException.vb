' Defines an exception type that adds nothing to Exception and only forwards a message, an inner
' exception or serialized data to the base constructors.
Namespace Obdedex.MeasurementFramework.Measurement
    <Serializable()>
    Public Class DuplicateItemException
        Inherits Exception

        Public Sub New()
            MyBase.New()
        End Sub

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub

        Public Sub New(message As String, innerExcepetion As Exception)
            MyBase.New(message, innerExcepetion)
        End Sub

        ''' <summary>
        ''' Needed together with the Serializable attribute so the exception can be rebuilt when it
        ''' is deserialized.
        ''' </summary>
        Protected Sub New(info As System.Runtime.Serialization.SerializationInfo, context As System.Runtime.Serialization.StreamingContext)
            MyBase.New(info, context)
        End Sub
    End Class
End Namespace
