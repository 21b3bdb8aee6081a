' Loads saved measurement sessions through an IFileSystem, accepting either a zip archive or a
' plain XML file. The format is found by sniffing the content: a zip check on the open stream
' comes first, then whether any XML root element can be read. Each branch then checks for its own
' session marker, which is an info entry in a zip or a root element equal to
' ContentIdMeasurementCollection in XML. Zip sessions read version, save date, id and title from
' the info entry, then extract the measurement collection into memory or into a temp directory
' that is removed afterwards. Load blocks on a background task, while LoadBegin reports the
' session or the exception to listeners through RaiseFileHandlingFinished.
Imports System.Globalization
Imports System.IO.Abstractions
Imports System.Text
Imports System.Xml
Imports Obdedex.MeasurementFramework.Zip

Namespace Obdedex.MeasurementFramework.Session
Public Class SessionLoader
    Inherits SessionFileHandling

#Region "MMF Session constants"

    ''' <summary>
    ''' These labels are both the keys of the info dictionary and the trailing tab-separated token
    ''' that marks each line of the zip info entry, in the layout value, tab, label.
    ''' </summary>
    Private Const IdLabel As String = "Id"
    Private Const TitleLabel As String = "Title"
    Private Const SaveDateLabel As String = "SaveDate"
#End Region

    ''' <summary>
    ''' Check if file contains a mmf session
    ''' </summary>
    ''' <param name="fileName">Path of file to be checked</param>
    ''' <returns>true if mmf session, false if not</returns>
    ''' <remarks>Prefer this method over once without fileSystem</remarks>

    Public Shared Function IsSessionFile(ByVal fileName As String) As Boolean
        ' Uses the real disk through a new FileSystem; tests pass a mock to the overload below
        ' instead.
        Return IsSessionFile(New FileSystem, fileName)
    End Function

    ''' <summary>
    ''' Checks if file contains a mmf session 
    ''' If True it can be loaded by the @Load method
    ''' </summary>
    ''' <returns>True if file contains a MMF Session</returns>
    ''' <param name="filesystem"></param>
    ''' <param name="fileName">Path of file to be checked</param>

    Public Shared Function IsSessionFile(ByVal filesystem As IFileSystem, ByVal fileName As String) As Boolean
        ' A missing file throws here, while an existing file that is neither a zip nor a session
        ' XML simply yields False.
        If filesystem.File.Exists(fileName) = False Then Throw New SessionLoaderException("File does not exist.", fileName, New IO.FileNotFoundException(fileName))

        Using stream As IO.Stream = filesystem.File.OpenRead(fileName)
            If ZipFile.IsZipFile(stream) Then
                ' The helper opens the file a second time for reading while this stream is still
                ' open.
                Return IsMMFSessionZipFile(filesystem, fileName)
            Else
                If IsXmlFile(filesystem, fileName) Then
                    Return IsMMFSessionXmlFile(filesystem, fileName)
                End If
            End If
        End Using

        Return False
    End Function

#Region "Loading Session Files wher old versions support"

    ''' <summary>
    ''' Loads a session file
    ''' </summary>
    ''' <param name="filesystem"></param>
    ''' <param name="fileName"></param>

    Friend Shared Function Load(ByVal filesystem As IFileSystem, ByVal fileName As String, Optional ByVal largeFileSupport As Boolean = True) As MeasurementSession
        If filesystem.File.Exists(fileName) = False Then Throw New SessionLoaderException("File does not exist.", fileName, New IO.FileNotFoundException(fileName))
        ' Blocking on Result means any failure inside LoadSession reaches the caller wrapped in an
        ' AggregateException, not as a bare SessionLoaderException.
        Return Task.Factory.StartNew(Function() LoadSession(filesystem, fileName, largeFileSupport)).Result
    End Function

    Friend Shared Sub LoadBegin(ByVal filesystem As IFileSystem, ByVal fileName As String, sender As Object, Optional largeFileSupport As Boolean = True)
        If filesystem.File.Exists(fileName) = False Then Throw New SessionLoaderException("File does not exist.", fileName, New IO.FileNotFoundException(fileName))
        ' Only the existence check throws on the caller's thread; every later failure goes to
        ' listeners instead, so LoadBegin itself returns as soon as the task is started.
        Dim loadTask As Task(Of MeasurementSession) = Task.Factory.StartNew(Function() LoadSession(filesystem, fileName, largeFileSupport))
        ' The continuation may run on a background thread, so handlers of the finished event must
        ' not assume the caller's thread.
        loadTask.ContinueWith(Sub()
                                  If loadTask.Exception IsNot Nothing Then
                                      RaiseFileHandlingFinished(sender, New SessionFileHandlingEventArgs(loadTask.Exception))
                                  Else
                                      ' The task has already completed at this point, so Result
                                      ' does not block.
                                      RaiseFileHandlingFinished(sender, New SessionFileHandlingEventArgs(loadTask.Result))
                                  End If
                              End Sub)
    End Sub

    Private Shared Function LoadSession(fileSystem As IFileSystem, fileName As String, largeFileSupport As Boolean) As MeasurementSession
        Using stream As IO.Stream = fileSystem.File.OpenRead(fileName)
            ' The zip check wins. The XML check opens the file again by name, so it is independent
            ' of this stream's position.
            If ZipFile.IsZipFile(stream) Then
                Return LoadZipFileFormat(fileSystem, fileName, largeFileSupport)
            ElseIf IsXmlFile(fileSystem, fileName) Then
                Return LoadXmlFileFormat(fileSystem, fileName)
            Else
                Throw New SessionLoaderException("Loaded file is not a valid Session file (Not a ziped file and not a xml file).", fileName)
            End If
        End Using
    End Function

    Private Shared Function LoadZipFileFormat(fileSystem As IFileSystem, fileName As String, largeFileSupport As Boolean) As MeasurementSession
        ' A zip without the info entry is refused rather than treated as a measurement archive.
        If IsMMFSessionZipFile(fileSystem, fileName) Then
            Return LoadZipFile(fileSystem, fileName, largeFileSupport)
        End If
        Throw New SessionLoaderException("Loaded file is not a valid Session file (Zip file but no MMF file).", fileName)
    End Function

    Private Shared Function LoadXmlFileFormat(fileSystem As IFileSystem, fileName As String) As MeasurementSession
        If IsMMFSessionXmlFile(fileSystem, fileName) Then
            Return LoadXmlFile(fileSystem, fileName)
        End If
        Throw New SessionLoaderException("Loaded file is not a valid Session file (Xml file but no MMF file).", fileName)
    End Function

    Private Shared Function GetRootElementName(fileSystem As IFileSystem, xmlFileName As String) As String
        ' The reader is declared outside the Using so that the Finally block can close it; closing
        ' it also closes the underlying stream.
        Dim reader As IO.StreamReader = Nothing
        Try
            Using stream As IO.Stream = fileSystem.File.OpenRead(xmlFileName)
                reader = New IO.StreamReader(stream, New UTF8Encoding())
                Using xmlReader As XmlReader = XmlReader.Create(reader)
                    ' Reading stops at the first start element, which is the root. Only the prolog
                    ' and the root tag must be well formed, and the rest of the document is not
                    ' checked here.
                    While (xmlReader.Read())
                        If (xmlReader.IsStartElement()) Then
                            Return xmlReader.Name
                        End If
                    End While
                End Using
            End Using
        Catch ex As Xml.XmlException
            ' Rethrows with the original stack. Both callers below catch this and turn it into
            ' False.
            Throw
        Finally
            If reader IsNot Nothing Then reader.Close()
        End Try

        ' A file with no start element returns empty, and IsXmlFile treats that as not XML.
        Return String.Empty
    End Function

    ''' <summary>
    ''' Checks if file is a Valid XML file
    ''' </summary>
    ''' <param name="fileSystem">FileSystem to save used. HD or Mock to test</param>
    ''' <param name="xmlFileName">Path of file to be checked</param>
    ''' <returns>True if Valid Xml file</returns>

    Protected Shared Function IsXmlFile(ByVal fileSystem As IFileSystem, ByVal xmlFileName As String) As Boolean
        Try
            ' Any exception, including an IO error, counts as not XML. LoadSession therefore
            ' reports such a file as an invalid session, not as a read failure.
            If String.IsNullOrEmpty(GetRootElementName(fileSystem, xmlFileName)) Then
                Return False
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Checks if File is a Valid Xml mmf session file
    ''' </summary>
    ''' <param name="fileSystem">FileSystem to save used. HD or Mock to test</param>
    ''' <param name="fileName">Name of file to be checked</param>

    Protected Shared Function IsMMFSessionXmlFile(ByVal fileSystem As IFileSystem, ByVal fileName As String) As Boolean
        Try
            If GetRootElementName(fileSystem, fileName) = ContentIdMeasurementCollection Then
                Return True
            End If
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Checks if zipfile is a Valid zip mmf session file
    ''' </summary>
    ''' <param name="fileSystem">FileSystem to save used. HD or Mock to test</param>
    ''' <param name="fileName">Name of file to be checked</param>

    Protected Shared Function IsMMFSessionZipFile(ByVal fileSystem As IFileSystem, ByVal fileName As String) As Boolean
        Using fs = fileSystem.File.OpenRead(fileName)
            Using zf = ZipFile.Read(fs)
                ' Only the info entry is checked. A zip that has it but lacks the measurement
                ' entry passes here and fails later during extraction.
                If zf.ContainsEntry(ContentIdInfo) Then Return True
                Return False
            End Using
        End Using
    End Function

#Region "Loading of Mmf Session ZIP file"

    Private Shared Function LoadZipFile(fileSystem As IFileSystem, fileName As String, largeFileSupport As Boolean) As MeasurementSession
        Using fs = fileSystem.File.OpenRead(fileName)
            Using zf = ZipFile.Read(fs)
                ' The info is read before any extraction, so a too-new version or a broken info
                ' entry stops the load before large data is unpacked.
                Dim info = GetInfoContent(zf, fileName, fileSystem)
                ' The temp-file path lets FromXmlFile read from disk, while the in-memory path
                ' holds the whole uncompressed entry in a MemoryStream.
                If largeFileSupport Then
                    Return ExtractAndLoadSessionInTempFile(zf, fileName, info)
                Else
                    Return ExtractAndLoadSessionInMemory(zf, fileName, info)
                End If
            End Using
        End Using
    End Function

    Private Shared Function ExtractAndLoadSessionInMemory(zip As ZipFile, fileName As String, sessionInfo As Dictionary(Of String, Object)) As MeasurementSession
        Using extractionStream As IO.Stream = ExtractToStream(zip)
            Dim measurements = MeasurementCollection.FromXml(extractionStream)
            ' These casts hold because GetInfoContent always fills all three keys with a String, a
            ' Guid and a DateTime.
            Return New MeasurementSession(measurements, fileName, CType(sessionInfo(TitleLabel), String), CType(sessionInfo(IdLabel), Guid), CType(sessionInfo(SaveDateLabel), DateTime))
        End Using
    End Function

    Private Shared Function ExtractAndLoadSessionInTempFile(zip As ZipFile, fileName As String, sessionInfo As Dictionary(Of String, Object)) As MeasurementSession
        ' This starts empty so that the Finally block is harmless if extraction fails: File.Exists
        ' on an empty path returns False, and ExtractToTempFile has already removed its own
        ' directory.
        Dim tmpFile As String = String.Empty
        Try
            tmpFile = ExtractToTempFile(zip)
            Dim measurements = MeasurementCollection.FromXmlFile(tmpFile)
            Return New MeasurementSession(measurements, fileName, CType(sessionInfo(TitleLabel), String), CType(sessionInfo(IdLabel), Guid), CType(sessionInfo(SaveDateLabel), DateTime))
        Finally
            ' Runs on success and on failure, after FromXmlFile has returned, so the temp file is
            ' gone before the caller sees the session.
            DeleteTempPath(tmpFile)
        End Try
    End Function

    Private Shared Function ExtractToStream(zip As ZipFile) As IO.Stream
        Dim entry = zip.Item(ContentIdMeasurementCollection)
        Dim stream = New IO.MemoryStream()
        entry.Extract(stream)
        ' Rewinds the stream after Extract has written to it, so that FromXml reads from the
        ' start.
        stream.Position = 0
        Return stream
    End Function

    Private Shared Function ExtractToTempFile(zip As ZipFile) As String
        Dim entry = zip.Item(ContentIdMeasurementCollection)
        Dim tmpPath = CreateTempDirectory()
        ' The returned path is the entry's name under the new directory, which is where
        ' Extract(tmpPath) writes it.
        Dim tmpFile = IO.Path.Combine(tmpPath, entry.FileName)
        Try
            entry.Extract(tmpPath)
        Catch ex As Exception
            ' The caller never gets the name, so the directory and a partial file go here.
            IO.Directory.Delete(tmpPath, True)
            Throw
        End Try
        Return tmpFile
    End Function

    Private Shared Sub DeleteTempPath(tempFileName As String)
        Try
            If IO.File.Exists(tempFileName) Then
                IO.File.Delete(tempFileName)
                ' Removes the per-load directory; the delete is not recursive. Errors are
                ' swallowed so that cleanup never replaces the load's own result or exception.
                IO.Directory.Delete(IO.Path.GetDirectoryName(tempFileName))
            End If
        Catch ex As Exception
            ' ignore
        End Try
    End Sub

    Private Shared Function CreateTempDirectory() As String
        ' A fresh Guid name gives every load its own directory, so concurrent loads cannot
        ' collide.
        Dim tmpPath As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid().ToString())
        IO.Directory.CreateDirectory(tmpPath)
        Return tmpPath
    End Function

    ''' <summary>
    ''' Get a stream with the info file content
    ''' </summary>
    ''' <param name="zip"></param>
    ''' <param name="fileName">File Name is used as session name</param>

    Private Shared Function GetInfoContent(zip As ZipFile, fileName As String, fileSystem As IFileSystem) As Dictionary(Of String, Object)
        ' Defaults are stored first: the file's last write time, a new Guid and an empty title.
        ' Each info line only overrides its default when it has the expected label and parses.
        Dim infoDictionary = New Dictionary(Of String, Object)
        Try
            Dim entry = zip.Item(ContentIdInfo)
            Dim stream = New IO.MemoryStream()
            entry.Extract(stream)
            stream.Position = 0

            Using reader = New IO.StreamReader(stream)
                ' Consumes the version line, so the remaining lines are read in a fixed order:
                ' save date, then id, then title.
                CheckMMFSessionVersion(fileName, reader)

                infoDictionary.Add(SaveDateLabel, fileSystem.File.GetLastWriteTime(fileName))
                infoDictionary.Add(IdLabel, Guid.NewGuid)
                infoDictionary.Add(TitleLabel, "")
                ' A file with only the version line keeps all defaults. Later ReadLine calls past
                ' the end return Nothing, which the whitespace checks skip.
                If reader.EndOfStream = False Then
                    Dim saveDate = reader.ReadLine()
                    If String.IsNullOrWhiteSpace(saveDate) = False Then
                        Dim tokens = saveDate.Split(ControlChars.Tab)
                        Dim parsedDate As DateTime
                        ' The value is the first token and the label the last, and the date is
                        ' parsed with the invariant culture. A line with a wrong label or an
                        ' unparsable date keeps the file-time default.
                        If tokens.Last().Trim() = SaveDateLabel AndAlso DateTime.TryParse(tokens.First().Trim(), CultureInfo.InvariantCulture, DateTimeStyles.None, parsedDate) Then
                            infoDictionary(SaveDateLabel) = parsedDate
                        End If
                    End If
                    Dim id = reader.ReadLine()
                    If String.IsNullOrWhiteSpace(id) = False Then
                        Dim tokens = id.Split(ControlChars.Tab)
                        Dim parsedId As Guid
                        ' A line holding only the label has it as both first and last token, so
                        ' the Guid parse fails and the random default stays.
                        If tokens.Last().Trim() = IdLabel AndAlso Guid.TryParse(tokens.First().Trim(), parsedId) Then
                            infoDictionary(IdLabel) = parsedId
                        End If
                    End If
                    Dim title = reader.ReadLine()
                    If String.IsNullOrWhiteSpace(title) = False Then
                        Dim tokens = title.Split(ControlChars.Tab)
                        If tokens.Last().Trim() = TitleLabel Then
                            ' Rejoins every token except the label, so a title containing tabs
                            ' survives: "A", tab, "B", tab, "Title" yields "A", tab, "B". Unlike
                            ' date and id, the title is not trimmed.
                            infoDictionary(TitleLabel) = String.Join(ControlChars.Tab, tokens.Take(tokens.Length - 1))
                        End If
                    End If
                End If
            End Using
        Catch ex As Exception
            ' Any failure is wrapped here, including the too-new-version exception from
            ' CheckMMFSessionVersion, which then arrives as this exception's inner exception.
            Throw New SessionLoaderException("Could not load session info.", fileName, ex)
        End Try
        Return infoDictionary
    End Function

    Private Shared Sub CheckMMFSessionVersion(fileName As String, reader As IO.StreamReader)
        ' The first line holds the version as its first tab-separated token, read with the
        ' invariant culture. An empty info entry makes ReadLine return Nothing and fails here.
        Dim versionEntry As String = reader.ReadLine()
        Dim versionToken() As String = versionEntry.Split(ControlChars.Tab)
        ' A first token that is not a number throws a FormatException, which GetInfoContent wraps
        ' as well.
        Dim version As Double = Double.Parse(versionToken.First().Trim(), CultureInfo.InvariantCulture)
        ' Only strictly higher versions are refused; equal and older versions are read with the
        ' same line layout.
        If version > MeasurementSessionVersion Then
            ' there are future measurement framework versions with changes not supported by this version
            Throw New SessionLoaderException("Loaded file is a valid Session file but in a version cannot be handled (MMF session version of file too high).", fileName)
        End If
    End Sub

#End Region

#Region "Loading of Mmf Session XML file"

    Private Shared Function LoadXmlFile(fileSystem As IFileSystem, fileName As String) As MeasurementSession
        ' The XML format carries no info, so the two-argument constructor gives the session a new
        ' Guid, an empty title and the current time as UpdatedAt.
        Dim measurements = MeasurementCollection.FromXmlFile(fileSystem, fileName)
        Return New MeasurementSession(measurements, fileName)
    End Function

#End Region

    ' avoids external instantiation
    Protected Sub New()
    End Sub

#End Region

End Class
End Namespace
