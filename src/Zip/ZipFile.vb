Imports System.IO
Imports System.IO.Compression
Imports System.Text

Namespace Obdedex.MeasurementFramework.Zip

    ''' <summary>
    ''' A zip archive on a stream, over <see cref="ZipArchive"/>. Created with the constructor
    ''' it writes a new archive: entries are added with <see cref="AddEntry"/> and <see cref="AddFile"/>,
    ''' and <see cref="Dispose"/> writes the central directory and the <see cref="Comment"/>. Opened
    ''' with <see cref="Read"/> it gives access to the entries of an existing archive. The stream is
    ''' never closed; it belongs to the caller.
    ''' </summary>
    Public Class ZipFile
        Implements IDisposable

        Private ReadOnly _stream As Stream
        Private ReadOnly _archive As ZipArchive
        Private ReadOnly _isNewArchive As Boolean

        ''' <summary>
        ''' Starts a new, empty archive that is written into <paramref name="output"/>. The output
        ''' must be seekable for the comment to be written.
        ''' </summary>
        Public Sub New(ByVal output As Stream)
            Me._stream = output
            Me._archive = New ZipArchive(output, ZipArchiveMode.Create, True)
            Me._isNewArchive = True
        End Sub

        Private Sub New(ByVal input As Stream, ByVal archive As ZipArchive)
            Me._stream = input
            Me._archive = archive
        End Sub

        ''' <summary>
        ''' The archive comment, written into the end record when a new archive is disposed.
        ''' </summary>
        Public Property Comment As String

        ''' <summary>
        ''' The entry with exactly this name, or Nothing when the archive has none.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal entryName As String) As ZipEntry
            Get
                Dim entry As ZipArchiveEntry = Me._archive.GetEntry(entryName)
                If entry Is Nothing Then
                    Return Nothing
                End If
                Return New ZipEntry(entry)
            End Get
        End Property

        ''' <summary>
        ''' True when the stream starts with a zip signature: a local file header ("PK" 3 4) or the
        ''' end record of an empty archive ("PK" 5 6). Streams shorter than 4 bytes give False. The
        ''' stream is read from its current position.
        ''' </summary>
        Public Shared Function IsZipFile(ByVal s As Stream) As Boolean
            Dim signature(3) As Byte
            Dim count As Integer = 0
            Dim read As Integer
            Do
                read = s.Read(signature, count, signature.Length - count)
                count += read
            Loop While read > 0 AndAlso count < signature.Length

            Return count = signature.Length AndAlso
                   signature(0) = AscW("P"c) AndAlso signature(1) = AscW("K"c) AndAlso
                   ((signature(2) = 3 AndAlso signature(3) = 4) OrElse (signature(2) = 5 AndAlso signature(3) = 6))
        End Function

        ''' <summary>
        ''' Opens the archive in <paramref name="s"/> for reading. Errors of a damaged archive
        ''' propagate.
        ''' </summary>
        Public Shared Function Read(ByVal s As Stream) As ZipFile
            Return New ZipFile(s, New ZipArchive(s, ZipArchiveMode.Read, True))
        End Function

        Public Function ContainsEntry(ByVal entryName As String) As Boolean
            Return Me._archive.GetEntry(entryName) IsNot Nothing
        End Function

        ''' <summary>
        ''' Stores <paramref name="content"/> from its current position as a new entry, then closes it.
        ''' </summary>
        Public Sub AddEntry(ByVal entryName As String, ByVal content As Stream)
            Try
                Using entryStream As Stream = Me._archive.CreateEntry(entryName, CompressionLevel.Optimal).Open()
                    content.CopyTo(entryStream)
                End Using
            Finally
                content.Dispose()
            End Try
        End Sub

        ''' <summary>
        ''' Stores the file at <paramref name="sourcePath"/> (on disk) as the entry
        ''' <paramref name="entryName"/>; backslashes in the name become slashes.
        ''' </summary>
        Public Sub AddFile(ByVal entryName As String, ByVal sourcePath As String)
            Me.AddEntry(entryName.Replace("\"c, "/"c), File.OpenRead(sourcePath))
        End Sub

        ''' <summary>
        ''' A new archive: writes the central directory and the end record with the comment into
        ''' the output. The output stays open.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            Me._archive.Dispose()
            If Me._isNewArchive AndAlso Not String.IsNullOrEmpty(Me.Comment) Then
                Me.WriteComment()
            End If
        End Sub

        ''' <summary>
        ''' ZipArchive writes an end record with an empty comment as the last bytes of the archive.
        ''' Its comment length is set and the comment appended after it.
        ''' </summary>
        Private Sub WriteComment()
            Dim commentBytes() As Byte = Encoding.UTF8.GetBytes(Me.Comment)
            Me._stream.Position -= 2
            Me._stream.WriteByte(CByte(commentBytes.Length And &HFF))
            Me._stream.WriteByte(CByte(commentBytes.Length >> 8))
            Me._stream.Write(commentBytes, 0, commentBytes.Length)
            Me._stream.Flush()
        End Sub

    End Class

End Namespace
