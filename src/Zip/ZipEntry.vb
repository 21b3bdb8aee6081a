Imports System.IO
Imports System.IO.Compression

Namespace Obdedex.MeasurementFramework.Zip

    ''' <summary>
    ''' One entry of a <see cref="ZipFile"/> opened for reading.
    ''' </summary>
    Public Class ZipEntry

        Private ReadOnly _entry As ZipArchiveEntry

        Friend Sub New(ByVal entry As ZipArchiveEntry)
            Me._entry = entry
        End Sub

        ''' <summary>
        ''' The full name of the entry inside the archive, e.g. "Raw/M1_run.bin".
        ''' </summary>
        Public ReadOnly Property FileName As String
            Get
                Return Me._entry.FullName
            End Get
        End Property

        ''' <summary>
        ''' Writes the decompressed content into <paramref name="target"/> at its current position.
        ''' The target stays open and is not rewound.
        ''' </summary>
        Public Sub Extract(ByVal target As Stream)
            Using source As Stream = Me._entry.Open()
                source.CopyTo(target)
            End Using
        End Sub

        ''' <summary>
        ''' Writes the decompressed content to the file <see cref="FileName"/> below
        ''' <paramref name="baseDirectory"/>, creating missing folders and overwriting a file.
        ''' </summary>
        Public Sub Extract(ByVal baseDirectory As String)
            Dim targetPath As String = Path.Combine(baseDirectory, Me.FileName)
            Directory.CreateDirectory(Path.GetDirectoryName(targetPath))
            Using target As Stream = File.Create(targetPath)
                Me.Extract(target)
            End Using
        End Sub

    End Class

End Namespace
