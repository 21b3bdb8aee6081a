Imports System.IO
Imports System.IO.Abstractions
Imports System.IO.Compression
Imports System.Text
Imports System.Threading
Imports Obdedex.MeasurementFramework.Measurement
Imports Obdedex.MeasurementFramework.Session
Imports Obdedex.MeasurementFramework.Types
Imports Obdedex.MeasurementFramework.Units
Imports Obdedex.MeasurementFramework.Values

Namespace Obdedex.MeasurementFramework.Tests

    ''' <summary>
    ''' Saving, opening, indexing and backing up sessions, with real temp files.
    ''' </summary>
    Public Class SessionTests
        Implements IDisposable

        ''' <summary>
        ''' xUnit creates a new instance per test, so each test gets its own folder. The constructor
        ''' creates it and Dispose deletes it with everything inside.
        ''' </summary>
        Private ReadOnly _directory As String = Path.Combine(Path.GetTempPath(), "SessionTests_" & Guid.NewGuid().ToString("N"))
        ''' <summary>
        ''' The real file system behind the abstraction that the session APIs take, so the files
        ''' really land on disk.
        ''' </summary>
        Private ReadOnly _fileSystem As IFileSystem = New FileSystem()

        Public Sub New()
            Directory.CreateDirectory(_directory)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Directory.Delete(_directory, True)
        End Sub

        Private Function TempFile(name As String) As String
            Return Path.Combine(_directory, name)
        End Function

        Private Shared Function Triple(itemType As ItemType) As MeasurementItemIdentifierTriple
            ' Every item uses the DeviceInfo sensor and the Empty device, so the item type alone
            ' tells the triples apart when items are looked up.
            Return New MeasurementItemIdentifierTriple(itemType, StandardSensorTypes.DeviceInfo, StandardDeviceTypes.Empty)
        End Function

        Private Shared Function NewMeasurement(ParamArray items() As MeasurementItem) As SingleMeasurement
            Dim measurement As New SingleMeasurement()
            For Each item In items
                measurement.MeasurementItemCollection.Add(item)
            Next
            Return measurement
        End Function

        ''' <summary>
        ''' Two measurements: a dose and a wave longer than the default array quota (16384), and two
        ''' strings with a duration.
        ''' </summary>
        Private Shared Function CreateSession() As MeasurementSession
            ' The sine values give the long wave varying data instead of a constant.
            Dim samples = Enumerable.Range(0, 20000).Select(Function(i) CSng(Math.Sin(i / 100.0))).ToArray()
            Dim session As New MeasurementSession(New MeasurementCollection(), "", "Morning run")
            session.Measurements.Items.Add(NewMeasurement(
                New MeasurementItem(New ValueOfDouble(1.25, 3, StandardUnits.Gray), Triple(StandardItemTypes.Dose)),
                New MeasurementItem(New ValueOfWave(New WaveData(samples, 0.5, 0.001), 4, StandardUnits.Volt), Triple(StandardItemTypes.Generic))))
            session.Measurements.Items.Add(NewMeasurement(
                New MeasurementItem(New ValueOfString("SN-4711"), Triple(StandardItemTypes.SerialNumber)),
                New MeasurementItem(New ValueOfString("Radiography"), Triple(StandardItemTypes.Modality)),
                New MeasurementItem(New ValueOfDouble(7, 2, StandardUnits.Second), Triple(StandardItemTypes.Duration))))
            Return session
        End Function

        Private Shared Sub AssertSameItems(expected As MeasurementSession, actual As MeasurementSession)
            Assert.Equal(expected.Measurements.Items.Count, actual.Measurements.Items.Count)
            ' Measurements are compared by position, and each one's Index must equal that
            ' position.
            For index = 0 To expected.Measurements.Items.Count - 1
                Dim original = expected.Measurements.Items(index).MeasurementItemCollection
                Dim copy = actual.Measurements.Items(index).MeasurementItemCollection
                Assert.Equal(index, actual.Measurements.Items(index).Index)
                Assert.Equal(original.Count, copy.Count)
                For Each item In original
                    ' Items are looked up by triple, so their order inside a measurement does not
                    ' have to survive the save.
                    Assert.Equal(item, copy.Item(item.IdentifierTriple))
                Next
            Next
        End Sub

        ''' <summary>
        ''' Both largeFileSupport settings must open the same saved file with the same result.
        ''' </summary>
        <Theory>
        <InlineData(True)>
        <InlineData(False)>
        Public Sub SaveAsAndOpenGiveBackTheSession(largeFileSupport As Boolean)
            Dim fileName = TempFile("session.zip")
            Using session = CreateSession()
                ' A string longer than the default string quota (8192).
                session.Measurements.Items(1).MeasurementItemCollection.Add(New MeasurementItem(New ValueOfString(New String("x"c, 9000)), Triple(StandardItemTypes.ErrorMessage)))
                session.SaveAs(_fileSystem, fileName)

                ' A successful SaveAs clears the changed flag and takes on the new file name.
                Assert.False(session.SessionHasChanged)
                Assert.Equal(fileName, session.FileName)
                Using loaded = MeasurementSession.Open(_fileSystem, fileName, largeFileSupport)
                    Assert.Equal("Morning run", loaded.Title)
                    ' The session Id is written and read back, not regenerated on open.
                    Assert.Equal(session.Id, loaded.Id)
                    Assert.Equal(fileName, loaded.FileName)
                    AssertSameItems(session, loaded)
                End Using
            End Using
        End Sub

        <Fact>
        Public Sub SaveAsWritesInfoMeasurementsRawDataAndComment()
            Dim rawFile = TempFile("run.bin")
            File.WriteAllBytes(rawFile, New Byte() {1, 2, 3, 250})
            Dim fileName = TempFile("raw.zip")
            Dim rawData As New Dictionary(Of String, List(Of Tuple(Of String, String))) From {
                {"Raw", New List(Of Tuple(Of String, String)) From {Tuple.Create(rawFile, "M1")}}}

            Using session = CreateSession()
                session.SaveAs(_fileSystem, fileName, rawData)

                Using archive As New ZipArchive(File.OpenRead(fileName), ZipArchiveMode.Read)
                    ' Info comes first, then MeasurementCollection, then the raw files.
                    Assert.Equal({"Info", "MeasurementCollection", "Raw/M1_run.bin"}, archive.Entries.Select(Function(e) e.FullName))
                    Using raw As New MemoryStream()
                        archive.GetEntry("Raw/M1_run.bin").Open().CopyTo(raw)
                        Assert.Equal(New Byte() {1, 2, 3, 250}, raw.ToArray())
                    End Using
                    Using info As New MemoryStream()
                        archive.GetEntry("Info").Open().CopyTo(info)
                        ' Each Info line is a value, a tab and a key. The save date's value
                        ' varies, so only its key is checked.
                        Dim lines = Encoding.UTF8.GetString(info.ToArray()).Split({vbCrLf, vbLf}, StringSplitOptions.None)
                        Assert.Equal("1" & vbTab & "MeasurementSessionVersion", lines(0))
                        Assert.EndsWith(vbTab & "SaveDate", lines(1))
                        Assert.Equal(session.Id.ToString() & vbTab & "Id", lines(2))
                        Assert.Equal("Morning run" & vbTab & "Title", lines(3))
                    End Using
                End Using
            End Using

            ' The comment sits at the very end, after the end of central directory record.
            Dim bytes = File.ReadAllBytes(fileName)
            ' The record is 22 bytes plus its comment, so the search starts 22 bytes from the end
            ' and walks backward until it finds the record's signature.
            Dim endRecord = bytes.Length - 22
            While Not (bytes(endRecord) = &H50 AndAlso bytes(endRecord + 1) = &H4B AndAlso bytes(endRecord + 2) = 5 AndAlso bytes(endRecord + 3) = 6)
                endRecord -= 1
            End While
            ' The comment length is the little-endian 16-bit field at offset 20 of the record.
            Dim commentLength = bytes(endRecord + 20) + 256 * bytes(endRecord + 21)
            ' The record plus its comment ends exactly at the end of the file, so nothing follows
            ' the comment.
            Assert.Equal(bytes.Length, endRecord + 22 + commentLength)
            Assert.StartsWith("Created on ", Encoding.UTF8.GetString(bytes, endRecord + 22, commentLength))
        End Sub

        <Fact>
        Public Sub SaveAsWithMissingRawDataThrowsAndKeepsTheSessionUnsaved()
            Dim rawData As New Dictionary(Of String, List(Of Tuple(Of String, String))) From {
                {"Raw", New List(Of Tuple(Of String, String)) From {Tuple.Create(TempFile("missing.bin"), "M1")}}}

            Using session = CreateSession()
                Dim ex = Assert.Throws(Of MeasurementSessionException)(Sub() session.SaveAs(_fileSystem, TempFile("raw.zip"), rawData))

                ' The missing file surfaces two levels down, wrapped twice before it reaches the
                ' caller as a MeasurementSessionException.
                Assert.IsType(Of RawDataNotFoundException)(ex.InnerException.InnerException)
                Assert.Equal("", session.FileName)
                Assert.True(session.SessionHasChanged)
                ' A failed SaveAs keeps no file name, leaves the session marked changed and clears
                ' the file-handling flag.
                Assert.False(session.FileHandlingIsActive)
            End Using
        End Sub

        <Fact>
        Public Sub SaveNeedsAFileNameAndWritesOnlyAChangedSession()
            Using unnamed As New MeasurementSession()
                Dim ex = Assert.ThrowsAny(Of MeasurementSessionException)(Sub() unnamed.Save(_fileSystem))
                ' The specific exception type is checked by name, and ThrowsAny lets that derived
                ' type pass.
                Assert.Equal("MeasurementSessionNoFilenameException", ex.GetType().Name)
            End Using

            Dim fileName = TempFile("session.zip")
            Using session = CreateSession()
                session.SaveAs(_fileSystem, fileName)
                ' The file is deleted behind the session's back, so the next Save can show whether
                ' it writes anything.
                File.Delete(fileName)

                session.Save(_fileSystem)
                ' An unchanged session is not written by Save, so the file stays missing.
                Assert.False(File.Exists(fileName))

                ' A changed result of any item marks the session changed.
                session.Measurements.Items(0).MeasurementItemCollection.Item(Triple(StandardItemTypes.Dose)).Result.SetData(2.5)
                Assert.True(session.SessionHasChanged)
                session.Save(_fileSystem)
                Assert.True(File.Exists(fileName))
            End Using
        End Sub

        <Fact>
        Public Sub OpenRefusesANewerSessionVersion()
            Dim fileName = TempFile("future.zip")
            Using archive As New ZipArchive(File.Create(fileName), ZipArchiveMode.Create)
                Using writer As New StreamWriter(archive.CreateEntry("Info").Open())
                    ' Only the version line is written, and version 2 is newer than the version 1
                    ' that SaveAs writes.
                    writer.Write("2" & vbTab & "MeasurementSessionVersion" & vbCrLf)
                End Using
            End Using

            ' The failure reaches the caller wrapped in an AggregateException around the loader's
            ' exception.
            Dim ex = Assert.Throws(Of AggregateException)(Function() MeasurementSession.Open(_fileSystem, fileName))

            Dim loaderException = Assert.IsType(Of SessionLoaderException)(ex.InnerException)
            Assert.Equal(fileName, loaderException.Filename)
            Dim versionException = Assert.IsType(Of SessionLoaderException)(loaderException.InnerException)
            ' Both the outer and the inner loader exception carry the file name.
            Assert.Equal(fileName, versionException.Filename)

            ' Version 1.0 opens where the decimal separator is a comma.
            Dim current = TempFile("current.zip")
            Using session = CreateSession()
                session.SaveAs(_fileSystem, current)
            End Using
            Using archive As New ZipArchive(File.Open(current, FileMode.Open), ZipArchiveMode.Update)
                ' An entry in Update mode is replaced by deleting it and creating a new one with
                ' the same name.
                archive.GetEntry("Info").Delete()
                Using writer As New StreamWriter(archive.CreateEntry("Info").Open())
                    writer.Write("1.0" & vbTab & "MeasurementSessionVersion" & vbCrLf)
                End Using
            End Using
            Dim previousCulture = Thread.CurrentThread.CurrentCulture
            ' German culture uses a comma as decimal separator, so "1.0" has to be parsed
            ' independently of culture. Finally restores the culture for later tests on this
            ' thread.
            Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
            Try
                MeasurementSession.Open(_fileSystem, current).Dispose()
            Finally
                Thread.CurrentThread.CurrentCulture = previousCulture
            End Try
        End Sub

        <Fact>
        Public Sub IsSessionFileTellsSessionsFromOtherFilesAndXmlSessionsOpen()
            Dim zipSession = TempFile("session.zip")
            Dim xmlSession = TempFile("session.xml")
            Dim previousDirectory = Environment.CurrentDirectory
            Using session = CreateSession()
                ' Bare file names are saved in the current folder.
                Environment.CurrentDirectory = _directory
                Try
                    session.SaveAs(_fileSystem, "session.zip")
                    ' The XML form is written beside the zip, and it opens with an empty Title
                    ' while its items match.
                    Call New SessionSaver().SaveAsXml(_fileSystem, session, "session.xml")
                Finally
                    Environment.CurrentDirectory = previousDirectory
                End Try

                Using loaded = MeasurementSession.Open(_fileSystem, xmlSession)
                    Assert.Equal("", loaded.Title)
                    AssertSameItems(session, loaded)
                End Using
            End Using
            Dim otherXml = TempFile("other.xml")
            ' An XML file with a root other than a session's has to be told apart from a real XML
            ' session.
            File.WriteAllText(otherXml, "<Settings><Port>COM3</Port></Settings>")
            Dim otherZip = TempFile("other.zip")
            Using archive As New ZipArchive(File.Create(otherZip), ZipArchiveMode.Create)
                ' A zip without the session's entries is not a session file.
                archive.CreateEntry("readme.txt")
            End Using
            Dim text = TempFile("notes.txt")
            File.WriteAllText(text, "just text")

            Assert.True(SessionLoader.IsSessionFile(_fileSystem, zipSession))
            Assert.True(SessionLoader.IsSessionFile(_fileSystem, xmlSession))
            Assert.False(SessionLoader.IsSessionFile(_fileSystem, otherXml))
            Assert.False(SessionLoader.IsSessionFile(_fileSystem, otherZip))
            Assert.False(SessionLoader.IsSessionFile(_fileSystem, text))
            ' A missing file throws instead of returning False.
            Assert.Throws(Of SessionLoaderException)(Function() SessionLoader.IsSessionFile(_fileSystem, TempFile("missing.zip")))

            ' A measurement type of the host is read back only once it is registered as known type.
            Dim hostXml = TempFile("host.xml")
            Using session As New MeasurementSession()
                session.Measurements.Items.Add(New HostMeasurement())
                Call New SessionSaver().SaveAsXml(_fileSystem, session, hostXml)
            End Using
            ' Until the host type is registered, opening the file fails.
            Assert.Throws(Of AggregateException)(Function() MeasurementSession.Open(_fileSystem, hostXml))
            ' The registration makes the host type readable, and the Open that follows returns it
            ' as HostMeasurement.
            KnownTypesLocator.AddKnownType(GetType(HostMeasurement))
            Using loaded = MeasurementSession.Open(_fileSystem, hostXml)
                Assert.IsType(Of HostMeasurement)(loaded.Measurements.Items.Single())
            End Using
        End Sub

        <Fact>
        Public Sub LinkedMeasurementsGetHierarchicalIndices()
            Dim indexTriple As New MeasurementItemIdentifierTriple(StandardItemTypes.MeasurementHierarchicalIndex, StandardSensorTypes.EmptySensor, StandardDeviceTypes.Empty)
            ' A measurement carrying a MeasurementLink item is numbered as a child of the unlinked
            ' measurement before it.
            Dim link As Func(Of SingleMeasurement) = Function() NewMeasurement(New MeasurementItem(New ValueOfString("parent"), Triple(StandardItemTypes.MeasurementLink)))
            Dim indices As Func(Of MeasurementCollection, IEnumerable(Of String)) =
                Function(c) c.Items.Select(Function(m) CStr(m.MeasurementItemCollection.Item(indexTriple).Result.Data)).ToList()

            Using collection As New MeasurementCollection()
                collection.Items.Add(NewMeasurement())
                collection.Items.Add(link())
                collection.Items.Add(link())
                collection.Items.Add(NewMeasurement())

                ' The two unlinked measurements get 1 and 2, and the linked ones 1.1 and 1.2.
                ' Index stays a zero-based position, 2 for the third item.
                Assert.Equal({"1", "1.1", "1.2", "2"}, indices(collection))
                Assert.Equal(2, collection.Items(2).Index)

                Dim removed = collection.Items(0)
                collection.Items.RemoveAt(0)

                ' With the parent removed, the linked measurements have no parent before them and
                ' become 0.1 and 0.2. The remaining unlinked one becomes 1.
                Assert.Equal({"0.1", "0.2", "1"}, indices(collection))
                ' A measurement removed from the collection gets the Index -1.
                Assert.Equal(-1, removed.Index)

                Dim clone = DirectCast(collection.Clone(), MeasurementCollection)
                clone.Items.Insert(0, NewMeasurement())
                ' Inserting an unlinked measurement at the front of the clone renumbers it back to
                ' the original pattern.
                Assert.Equal({"1", "1.1", "1.2", "2"}, indices(clone))
            End Using
        End Sub

        <Fact>
        Public Sub FinishedMeasurementIsBackedUpAndFoundAgain()
            ' A unique serial picks out this test's backup among other measurements the restorer
            ' may find in the backup directory.
            Dim serial = "backup " & Guid.NewGuid().ToString()
            ' The event may fire on another thread, so the test waits on this handle with a
            ' 60-second limit instead of checking right away.
            Dim saved As New ManualResetEventSlim(False)
            Dim backupFile As String = Nothing
            Try
                Using session As New MeasurementSession(), saver As New BackupAutoSaver(_fileSystem, session)
                    AddHandler saver.MeasurementSaved, Sub(sender, e)
                                                           backupFile = e.BackupFileName
                                                           saved.Set()
                                                       End Sub
                    Dim measurement = NewMeasurement(New MeasurementItem(New ValueOfString(serial), Triple(StandardItemTypes.SerialNumber)))
                    session.Measurements.Items.Add(measurement)

                    ' Switching the measurement to Finished triggers the backup, and
                    ' MeasurementSaved reports the backup file.
                    DirectCast(measurement, IMeasurementManipulation).SetState(MeasurementState.Finished)

                    Assert.True(saved.Wait(TimeSpan.FromSeconds(60)))
                    Assert.True(File.Exists(backupFile))
                    ' The backup file lies directly in the saver's BackupDirectory.
                    Assert.Equal(saver.BackupDirectory, Path.GetDirectoryName(backupFile))

                    ' Replacing a measurement by itself keeps its backup.
                    session.Measurements.Items(0) = measurement
                    Assert.True(File.Exists(backupFile))
                End Using

                Using restoredSession As New MeasurementSession(), restorer As New BackupAutoSaver(_fileSystem, restoredSession)
                    Dim found = 0
                    ' The callback reports how many old measurements were found. At least this
                    ' test's one is expected, and others may be there too.
                    restorer.CheckForOldMeasurements(Sub(args) found = args.Count)
                    ' The returned measurements are also appended to restoredSession, as the last
                    ' assertion checks.
                    Dim restored = restorer.GetAndAppendOldMeasurementsToSession()

                    Assert.True(found >= 1)
                    Dim copy = restored.Single(Function(m) m.MeasurementItemCollection.Contains(Triple(StandardItemTypes.SerialNumber)) AndAlso
                                                   CStr(m.MeasurementItemCollection.Item(Triple(StandardItemTypes.SerialNumber)).Result.Data) = serial)
                    Assert.Equal(MeasurementState.Finished, copy.MeasurementState)
                    ' The restored copy keeps its Finished state and is in the new session.
                    Assert.Contains(copy, restoredSession.Measurements.Items)
                End Using
            Finally
                ' Only this test's backup file is removed. It stays Nothing if the event never
                ' fired.
                If backupFile IsNot Nothing Then File.Delete(backupFile)
            End Try
        End Sub

    End Class

    ''' <summary>
    ''' A measurement type of a host application.
    ''' </summary>
    <System.Runtime.Serialization.DataContract(Name:="HostMeasurement", [Namespace]:="http://ns.example/Tests/")>
    Public Class HostMeasurement
        Inherits SingleMeasurement
    End Class

End Namespace
