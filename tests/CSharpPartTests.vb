Imports System.IO
Imports System.Xml.Linq
Imports Obdedex.MeasurementFramework
Imports Obdedex.MeasurementFramework.Session
Imports Obdedex.MeasurementFramework.Settings
Imports Obdedex.MeasurementFramework.Units
Imports Obdedex.MeasurementFramework.Values

''' <summary>
''' Covers a settings lookup by identifier, opening a session from command-line arguments, and
''' cloning a single-array value.
''' </summary>
Public Class CSharpPartTests

    <Fact>
    Public Sub SettingIsStoredAndFoundAgainByItsIdentifier()
        ' A name and a Guid form the identifier; the lookup below builds a new identifier from the
        ' same two parts.
        Dim identifier As New SettingsIdentifier("Port", Guid.NewGuid())
        Dim setting As New XElement("Port", "COM3")
        Dim settings As New SettingsCollection()
        settings.Add(New XSettingsItem(identifier, setting))

        Dim dictionary As New ReadOnlySettingsDictionary(settings)
        ' An equal identifier finds the setting, not only the instance it was stored under.
        Dim found As XSettingsItem = dictionary(New SettingsIdentifier("Port", identifier.Id))

        Assert.Equal("COM3", found.Setting.Value)
    End Sub

    <Fact>
    Public Sub CommandLineOpenerOpensTheNamedSessionOrStartsANewOne()
        ' GetTempFileName creates an empty file that the session is saved over; Finally deletes it
        ' even when an assert fails.
        Dim fileName As String = Path.GetTempFileName()
        Try
            Dim saved As New MeasurementSession(New MeasurementCollection(), fileName, "From the command line")
            saved.SaveAs(New System.IO.Abstractions.FileSystem(), fileName)

#Disable Warning BC40000
            ' BC40000 is the obsolete-member warning, silenced around these calls. Only the second
            ' argument names a session file; with one argument, a new empty session is started.
            Dim opened As MeasurementSession = New CommandLineOpener({"Program.exe", fileName}).GetSession()
            Dim fresh As MeasurementSession = New CommandLineOpener({"Program.exe"}).GetSession()
#Enable Warning BC40000

            Assert.Equal(saved.Id, opened.Id)
            Assert.Equal("From the command line", opened.Title)
            Assert.NotEqual(saved.Id, fresh.Id)
            Assert.Empty(fresh.Measurements.Items)
        Finally
            File.Delete(fileName)
        End Try
    End Sub

    <Fact>
    Public Sub SingleArrayCloneCopiesTheSamples()
#Disable Warning BC40000
        ' The same obsolete warning is silenced around this constructor.
        Dim original As New ValueOfSingleArray(New Single() {1.5F, 2.5F}, 3, StandardUnits.Second)
#Enable Warning BC40000
        Dim copy As ValueBase = original.Clone()

        Assert.Equal(DirectCast(original.Data, Single()), DirectCast(copy.Data, Single()))
        ' NotSame shows the clone holds its own array rather than the original's.
        Assert.NotSame(original.Data, copy.Data)
    End Sub

End Class
