Imports Obdedex.LogWrapper
Imports System.Diagnostics.CodeAnalysis
Imports System.Globalization
Imports Obdedex.MeasurementFramework.Common
Imports Obdedex.MeasurementFramework.Zip
Imports System.IO.Abstractions

Namespace Obdedex.MeasurementFramework.Session
    ''' <summary>
    ''' Writes a measurement session either as a zip archive or as plain XML. Only one save may run
    ''' at a time, and the base class FileHandlingIsActive flag enforces this.
    ''' </summary>
    Public Class SessionSaver : Inherits SessionFileHandling
        Private Shared ReadOnly Log As New Global.Obdedex.LogWrapper.Logger("Obdedex.MeasurementFramework.Session.SessionSaver")

        ''' <summary>
        ''' Saves the MeasurementSession in zip (*.MMF.zip) format. 
        ''' In addition to the normal session metadata, all measurement results are exported as well.
        ''' The <paramref name="additionalCollections"/> are stored in subdirectories with the entry name being 
        ''' <c>'<paramref name="additionalCollections"/>.Key'/'<paramref name="additionalCollections"/>.Value.Item2'_'file name'</c>
        ''' where <c>file name</c> is the name of the file given in Item1.
        ''' </summary>
        ''' <param name="session">The measurement session that should be exported. </param>
        ''' <param name="fileName">The location and name to which the file should be saved.</param>
        ''' <param name="fileSystem">The files system to save the file to.</param>
        ''' <param name="additionalCollections">Optional additional collections to add to the zip archive.
        ''' The key of the dictionary is the name of the directory (subdirectory of the zip file) the data will be stored in. 
        ''' The item1 of the tuple contains the full path to the file in the file system, item2 the prefix of the name the file gets in the zip archive.</param>
        ''' <exception cref="MeasurementSessionException">An error occurred</exception>
        ''' <exception cref="MeasurementSessionAnotherFileActionIsActiveException">Another file action is still active</exception>
        ''' <exception cref="System.ArgumentNullException">
        ''' <list type="bullet">
        ''' <item><paramref name="fileName"/> is <c>null</c> or <see cref="String.Empty"/>.</item>
        ''' <item><paramref name="session"/> is <c>null</c></item>
        ''' </list>
        ''' </exception>
        Public Overridable Sub SaveAsZip(ByVal fileSystem As IFileSystem, ByVal session As MeasurementSession, ByVal fileName As String, Optional ByVal additionalCollections As Dictionary(Of String, List(Of Tuple(Of String, String))) = Nothing)
            ' All three checks run before the Try. Their exceptions reach the caller unwrapped,
            ' and the Finally that clears FileHandlingIsActive does not run, so a call rejected
            ' because another action is active leaves that action's flag set.
            If String.IsNullOrEmpty(fileName) Then
                Throw New ArgumentNullException("fileName")
            End If
            If FileHandlingIsActive Then
                Throw New MeasurementSessionAnotherFileActionIsActiveException("Only one file action can be performed at a time.")
            End If
            If session Is Nothing Then
                Throw New ArgumentNullException("session")
            End If

            ' These start as Nothing so the Finally can still run when a step fails before they
            ' are assigned. DisposeStreams and DeleteTmpFiles both skip Nothing.
            Dim content As List(Of Tuple(Of String, IO.Stream)) = Nothing
            Dim tmpFiles As List(Of Tuple(Of String, String)) = Nothing
            Dim combinedAdditonalCollections As New Dictionary(Of String, List(Of Tuple(Of String, String)))

            Try
                CreateDirectory(fileSystem, fileName)
                ' The flag is set inside the Try, so the Finally clears it on every path from here
                ' on, including a failing CreateDirectory.
                FileHandlingIsActive = True

                content = CreateContent(session)
                tmpFiles = CreateTmpFiles(fileSystem, session.Measurements)
                ' A null or empty dictionary is replaced by an empty one, so the zip then holds
                ' only the info entry and the measurement collection.
                If Not (additionalCollections Is Nothing OrElse additionalCollections.Count < 1) Then
                    combinedAdditonalCollections = additionalCollections
                End If
                CreateZipFile(fileSystem, fileName, content, tmpFiles, combinedAdditonalCollections)

            Catch ex As Exception
                ' Every failure is wrapped again, including MeasurementSessionException from
                ' CreateZipFile. The message then repeats the inner message.
                Throw New MeasurementSessionException("An error occurred while saving the file: " & ex.Message, ex)
            Finally
                ' Cleanup happens only after the zip file and all its streams have been closed by
                ' CreateZipFile. In-memory streams are disposed and temporary files are deleted.
                FileHandlingIsActive = False
                DisposeStreams(content)
                DeleteTmpFiles(fileSystem, tmpFiles)
            End Try
        End Sub

        ''' <summary>
        ''' Deletes the file in Item2 of each tuple. An IOException is logged and swallowed, so one
        ''' locked file does not stop the remaining deletes or hide the exception that ended the
        ''' save.
        ''' </summary>
        Private Shared Sub DeleteTmpFiles(ByVal fileSystem As System.IO.Abstractions.IFileSystem, ByVal tmpFiles As IEnumerable(Of Tuple(Of String, String)))
            If Not tmpFiles Is Nothing Then
                For Each file As Tuple(Of String, String) In tmpFiles
                    Try
                        If fileSystem.File.Exists(file.Item2) Then
                            fileSystem.File.Delete(file.Item2)
                        End If
                    Catch ioe As System.IO.IOException
                        Log.Log(LogLevel.Warn, ioe, "Could not delete temporary measurement collection file: {0}", file.Item2)
                    End Try
                Next
            End If
        End Sub

        ''' <summary>
        ''' Serializes the measurements to a new temporary file. It returns the pairs (zip entry
        ''' name, temporary path) that AddFiles reads and DeleteTmpFiles removes.
        ''' </summary>
        Private Shared Function CreateTmpFiles(ByVal fileSystem As System.IO.Abstractions.IFileSystem, ByVal measurements As MeasurementCollection) As List(Of Tuple(Of String, String))
            Dim tmpFileName As String

            CreateTmpFiles = New List(Of Tuple(Of String, String))

            tmpFileName = fileSystem.Path.GetTempFileName()
            ' GetTempFileName already created an empty file, and ToXmlFile opens it with
            ' FileMode.Create, which overwrites it.
            measurements.ToXmlFile(fileSystem, tmpFileName)
            CreateTmpFiles.Add(New Tuple(Of String, String)(ContentIdMeasurementCollection, tmpFileName))
        End Function

        Private Shared Sub DisposeStreams(ByVal content As IEnumerable(Of Tuple(Of String, IO.Stream)))
            If Not (content Is Nothing) Then
                For Each tuple In content
                    If Not tuple.Item2 Is Nothing Then
                        tuple.Item2.Dispose()
                    End If
                Next
            End If
        End Sub

        Private Shared Function CreateContent(ByVal session As MeasurementSession) As List(Of Tuple(Of String, IO.Stream))
            CreateContent = New List(Of Tuple(Of String, IO.Stream))

            CreateContent.Add(New Tuple(Of String, IO.Stream)(ContentIdInfo, GetInfo(session)))
        End Function

        ''' <summary>
        ''' The StreamWriter is deliberately not disposed, because disposing it would also close the
        ''' MemoryStream being returned. The caller owns the stream and frees it through
        ''' DisposeStreams.
        ''' </summary>
        <SuppressMessage("Microsoft.Reliability", "CA2000:Objekte verwerfen, bevor Bereich verloren geht")> _
        Private Shared Function GetInfo(ByVal session As MeasurementSession) As IO.Stream
            Dim m As New IO.MemoryStream
            ' UTF8Encoding created with its default constructor writes no byte order mark.
            Dim w As New IO.StreamWriter(m, New System.Text.UTF8Encoding)

            ' Each line is "value<TAB>key", for example "1<TAB>MeasurementSessionVersion". The
            ' save time uses the invariant culture, so its format does not depend on the user's
            ' settings.
            w.WriteLine(MeasurementSessionVersion & vbTab & "MeasurementSessionVersion")
            w.WriteLine(Now.ToString(CultureInfo.InvariantCulture) & vbTab & "SaveDate")
            w.WriteLine(session.Id.ToString & vbTab & "Id")
            w.WriteLine(session.Title & vbTab & "Title")
            ' Flush pushes the buffered text into m. The stream is left positioned at its end, and
            ' AddStreams rewinds it.
            w.Flush()

            GetInfo = m
        End Function

        Private Shared Sub CreateZipFile(ByVal fileSystem As System.IO.Abstractions.IFileSystem, ByVal fileName As String, ByVal namedStreams As IEnumerable(Of Tuple(Of String, IO.Stream)), ByVal namedTmpFiles As IEnumerable(Of Tuple(Of String, String)), ByVal namedDirectories As Dictionary(Of String, List(Of Tuple(Of String, String))))
            ' FileMode.Create overwrites an existing archive. The zip object is disposed before
            ' the underlying file stream because the Using blocks are nested.
            Using s As IO.Stream = fileSystem.File.Open(fileName, IO.FileMode.Create)
                Using z As New Zip.ZipFile(s)
                    Try
                        AddComment(z)
                        AddStreams(z, namedStreams)
                        AddFiles(fileSystem, z, namedTmpFiles)
                        AddDirectories(fileSystem, z, namedDirectories)
                    Catch ex As Exception
                        ' Adds the target file name to the message. SaveAsZip then wraps this
                        ' exception once more.
                        Throw New MeasurementSessionException(String.Format(CultureInfo.CurrentCulture, "An error occurred while saving the session file ({0}): {1}", fileName, ex.Message), ex)
                    End Try
                End Using
            End Using
        End Sub

        Private Shared Sub AddComment(ByVal zip As Zip.ZipFile)
            zip.Comment = String.Format(CultureInfo.InvariantCulture, "Created on {0} from {1} in version {2}.", Now, Reflection.Assembly.GetExecutingAssembly().GetName().Name, Reflection.Assembly.GetExecutingAssembly().GetName().Version)
        End Sub

        Private Shared Sub AddFiles(ByVal fileSystem As System.IO.Abstractions.IFileSystem, ByVal zip As ZipFile, ByVal namedTmpFiles As IEnumerable(Of Tuple(Of String, String)))
            ' Item1 is the entry name and Item2 the path of the file whose content is stored.
            For Each tmpFile As Tuple(Of String, String) In namedTmpFiles
                Dim s As IO.Stream = fileSystem.File.OpenRead(tmpFile.Item2)
                zip.AddEntry(tmpFile.Item1, s)
            Next
        End Sub

        Private Shared Sub AddDirectories(ByVal fileSystem As System.IO.Abstractions.IFileSystem, ByVal zip As ZipFile, ByVal namedDirectories As Dictionary(Of String, List(Of Tuple(Of String, String))))
            If Not (namedDirectories Is Nothing) Then
                For Each dir As KeyValuePair(Of String, List(Of Tuple(Of String, String))) In namedDirectories
                    For Each file As Tuple(Of String, String) In dir.Value
                        ' A missing source file aborts the whole save with
                        ' RawDataNotFoundException instead of producing an archive with an entry
                        ' left out.
                        CheckRawDataAvailable(fileSystem, file)
                        ' Example: key "Raw", Item2 "M1", Item1 "C:\data\run.bin" gives entry
                        ' "Raw\M1_run.bin". Two files with the same prefix and file name in one
                        ' directory produce the same entry name.
                        zip.AddFile(IO.Path.Combine(dir.Key, file.Item2 & "_" & IO.Path.GetFileName(file.Item1)), file.Item1)
                    Next
                Next
            End If
        End Sub

        Private Shared Sub CheckRawDataAvailable(ByVal fileSystem As System.IO.Abstractions.IFileSystem, ByVal file As Tuple(Of String, String))
            If Not fileSystem.File.Exists(file.Item1) Then
                Throw New RawDataNotFoundException
            End If
        End Sub

        Private Shared Sub AddStreams(ByVal zip As Zip.ZipFile, ByVal namedStreams As IEnumerable(Of Tuple(Of String, IO.Stream)))
            For Each tuple In namedStreams
                ' GetInfo leaves its stream at the end. Without this rewind the info entry would
                ' be written empty.
                tuple.Item2.Position = 0
                zip.AddEntry(tuple.Item1, tuple.Item2)
            Next
        End Sub


        ''' <summary>
        ''' Does nothing when the target file or its directory already exists, or when the name has no
        ''' directory part (the current folder). Otherwise
        ''' Directory.CreateDirectory creates every missing parent level too.
        ''' </summary>
        Private Shared Sub CreateDirectory(ByVal fileSystem As System.IO.Abstractions.IFileSystem, ByVal fileName As String)
            Try
                If fileSystem.File.Exists(fileName) Then
                    Return
                End If

                Dim dir As String = IO.Path.GetDirectoryName(fileName)
                If dir = String.Empty OrElse fileSystem.Directory.Exists(dir) Then
                    Return
                End If

                fileSystem.Directory.CreateDirectory(dir)
            Catch ex As Exception
                Throw New MeasurementSessionException("An error occurred while creating the directory.", ex)
            End Try
        End Sub

        ''' <summary>
        ''' Saves the MeasurementSession in xml format.
        ''' </summary>
        ''' <param name="fileName">The location and name to which the file should be saved.</param>
        ''' <param name="fileSystem">The files system to save the file to.</param>
        ''' <param name="session">The measurement session that should be exported.</param>
        ''' <exception cref="MeasurementSessionException">An error occurred</exception>
        ''' <exception cref="MeasurementSessionAnotherFileActionIsActiveException">Another file action is still active</exception>
        ''' <exception cref="System.ArgumentNullException">
        ''' <list type="bullet">
        ''' <item><paramref name="fileName"/> is <c>null</c> or <see cref="String.Empty"/>.</item>
        ''' <item><paramref name="session"/> is <c>null</c></item>
        ''' </list>
        ''' </exception>
        Public Overridable Sub SaveAsXml(ByVal fileSystem As System.IO.Abstractions.IFileSystem, ByVal session As MeasurementSession, ByVal fileName As String)
            ' The checks have the same order and effects as in SaveAsZip. Only the measurement
            ' collection is written; session info and raw data are not.
            If String.IsNullOrEmpty(fileName) Then
                Throw New ArgumentNullException("fileName")
            End If
            If FileHandlingIsActive Then
                Throw New MeasurementSessionAnotherFileActionIsActiveException("Only one file action can be performed at a time.")
            End If
            If session Is Nothing Then
                Throw New ArgumentNullException("session")
            End If

            Try
                CreateDirectory(fileSystem, fileName)
                FileHandlingIsActive = True

                ' FileMode.Create inside ToXmlFile truncates an existing file.
                session.Measurements.ToXmlFile(fileSystem, fileName)
            Catch ex As Exception
                Throw New MeasurementSessionException("An error occurred while saving the file: " & ex.Message, ex)
            Finally
                FileHandlingIsActive = False
            End Try
        End Sub

    End Class
End Namespace
