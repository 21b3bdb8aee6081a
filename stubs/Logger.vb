' Small stand-in for the maker's own logging library (Obdedex.LogWrapper), which no package
' registry serves. It replaces Obdedex.LogWrapper.Logger and writes every entry through
' System.Diagnostics.Trace.
Imports System.Globalization

Namespace Obdedex.LogWrapper

    ''' <summary>
    ''' Writes log entries of a named source through <see cref="System.Diagnostics.Trace"/>. The
    ''' level becomes the trace category; entries with <see cref="LogLevel.None"/> are not written.
    ''' </summary>
    Public Class Logger

        Private ReadOnly _name As String

        Public Sub New()
            Me.New(String.Empty)
        End Sub

        Public Sub New(ByVal name As String)
            Me._name = If(name, String.Empty)
        End Sub

        Public Sub Trace(ByVal message As String)
            Me.Write(LogLevel.Trace, message, Nothing)
        End Sub

        Public Sub Trace(ByVal format As String, ParamArray args() As Object)
            Me.Write(LogLevel.Trace, FormatMessage(format, args), Nothing)
        End Sub

        Public Sub Debug(ByVal message As String)
            Me.Write(LogLevel.Debug, message, Nothing)
        End Sub

        Public Sub Debug(ByVal message As String, ByVal ex As Exception)
            Me.Write(LogLevel.Debug, message, ex)
        End Sub

        Public Sub Info(ByVal message As String)
            Me.Write(LogLevel.Info, message, Nothing)
        End Sub

        Public Sub Warn(ByVal message As String)
            Me.Write(LogLevel.Warn, message, Nothing)
        End Sub

        Public Sub Warn(ByVal message As String, ByVal ex As Exception)
            Me.Write(LogLevel.Warn, message, ex)
        End Sub

        Public Sub [Error](ByVal message As String)
            Me.Write(LogLevel.Error, message, Nothing)
        End Sub

        Public Sub [Error](ByVal message As String, ByVal ex As Exception)
            Me.Write(LogLevel.Error, message, ex)
        End Sub

        Public Sub Log(ByVal level As LogLevel, ByVal message As String)
            Me.Write(level, message, Nothing)
        End Sub

        Public Sub Log(ByVal level As LogLevel, ByVal message As String, ByVal ex As Exception)
            Me.Write(level, message, ex)
        End Sub

        Public Sub Log(ByVal level As LogLevel, ByVal ex As Exception, ByVal format As String, ParamArray args() As Object)
            Me.Write(level, FormatMessage(format, args), ex)
        End Sub

        Private Shared Function FormatMessage(ByVal format As String, ByVal args() As Object) As String
            If args Is Nothing OrElse args.Length = 0 Then
                Return format
            End If
            Return String.Format(CultureInfo.InvariantCulture, format, args)
        End Function

        Private Sub Write(ByVal level As LogLevel, ByVal message As String, ByVal ex As Exception)
            If level = LogLevel.None Then
                Return
            End If

            Dim text As String = Me._name & ": " & message
            If ex IsNot Nothing Then
                text = text & Environment.NewLine & ex.ToString()
            End If
            Global.System.Diagnostics.Trace.WriteLine(text, level.ToString())
        End Sub

    End Class

End Namespace
