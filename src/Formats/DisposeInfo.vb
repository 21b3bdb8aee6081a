' Holds bookkeeping for one disposable instance: a list of stack trace strings, started with the
' one given to the constructor, plus public count fields for disposals and for event handler
' additions and removals.
Namespace Obdedex.MeasurementFramework.Formats
Public Class DisposeInfo

    Public Property ConstructorStackTrace() As List(Of String)
        Get
            Return _ConstructorStackTrace
        End Get
        Set(value As List(Of String))
            _ConstructorStackTrace = value
        End Set
    End Property
    Private _ConstructorStackTrace As List(Of String)

    Public DisposeCount As Integer
    Public AddEventHandlerCount As Integer
    Public RemoveEventHandlerCount As Integer

    Public Sub New(stackTrace As String)
        ConstructorStackTrace = New List(Of String)
        ConstructorStackTrace.Add(stackTrace)
    End Sub

End Class
End Namespace
