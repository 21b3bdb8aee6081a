' Session variant whose file path is always the workspace path joined with the session's GUID plus
' AGold3FileExtension, so the file name follows from the id.
Imports Obdedex.MeasurementFramework.Measurement
Imports System.IO

Namespace Obdedex.MeasurementFramework.Session
  Public Class JournalSession
    Inherits MeasurementSession

    ''' <summary>
    ''' This overload stamps the current time as the update time; the next one keeps a given time.
    ''' </summary>
    Public Sub New(ByVal measurements As MeasurementCollection, ByVal workspacePath As String,
                   ByVal title As String, ByVal id As Guid)
      MyBase.New(measurements, Path.Combine(workspacePath, id.ToString() & SessionFileHandling.AGold3FileExtension), title, id, DateTime.Now)
    End Sub

    Public Sub New(ByVal measurements As MeasurementCollection, ByVal workspacePath As String,
                   ByVal title As String, ByVal id As Guid,
                   ByVal updatedAt As DateTime)
      MyBase.New(measurements, Path.Combine(workspacePath, id.ToString() & SessionFileHandling.AGold3FileExtension), title, id, updatedAt)
    End Sub
  End Class

  Public Module MeasurmentSessionExtensions
    ''' <summary>
    ''' Rebuilds a session as a JournalSession under the given workspace, keeping its measurements,
    ''' title, id and UpdatedAt; its path is replaced.
    ''' </summary>
    Public Function ToJournalSession(ms As MeasurementSession, workspacePath As String) As JournalSession
      Return New JournalSession(ms.Measurements, workspacePath, ms.Title, ms.Id, ms.UpdatedAt)
    End Function
  End Module
End Namespace
