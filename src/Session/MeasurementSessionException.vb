' Defines the exceptions raised when sessions are loaded and saved. MeasurementSessionException is
' the public base for two internal, more specific failures, while RawDataNotFoundException and
' SessionLoaderException derive directly from Exception, so catching the base does not catch those
' two. Each type has the usual constructors plus a protected serialization constructor.
' SessionLoaderException also carries the name of the file involved and writes it into and reads
' it out of the serialization data under one shared key.
Imports System.Runtime.Serialization

Namespace Obdedex.MeasurementFramework.Session
    <Serializable>
    Friend Class MeasurementSessionAnotherFileActionIsActiveException
        Inherits MeasurementSessionException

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

    ''' <summary>
    ''' Callers can catch this one type to handle both internal session failures defined above.
    ''' </summary>
    <Serializable>
    Public Class MeasurementSessionException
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

    <Serializable>
    Public Class RawDataNotFoundException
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

        Protected Sub New(serializationInfo As SerializationInfo, streamingContext As StreamingContext)
            MyBase.New(serializationInfo, streamingContext)
        End Sub
    End Class

    <Serializable>
    Friend Class MeasurementSessionNoFilenameException
        Inherits MeasurementSessionException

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

    <Serializable>
    Public Class SessionLoaderException
        Inherits Exception
        Private ReadOnly _filename As String

        Public ReadOnly Property Filename As String
            Get
                Return _filename
            End Get
        End Property

        ''' <summary>
        ''' Only the file name is set, so Message is the default text Exception supplies.
        ''' </summary>
        Public Sub New(filename As String)
            _filename = filename
        End Sub

        Public Sub New(message As String, filename As String)
            MyBase.New(message)
            _filename = filename
        End Sub

        Public Sub New(message As String, filename As String, innerException As Exception)
            MyBase.New(message, innerException)
            _filename = filename
        End Sub

        Protected Sub New(serializationInfo As SerializationInfo, streamingContext As StreamingContext)
            MyBase.New(serializationInfo, streamingContext)
            ' The key must match the one written in GetObjectData; a payload without it makes
            ' GetString throw.
            _filename = serializationInfo.GetString("Filename")
        End Sub

        Public Overrides Sub GetObjectData(info As SerializationInfo, context As StreamingContext)
            ' The base call writes the standard exception fields before the file name is added.
            MyBase.GetObjectData(info, context)
            info.AddValue("Filename", _filename)
        End Sub
    End Class
End Namespace
