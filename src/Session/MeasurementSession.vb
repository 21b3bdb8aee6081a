Imports System.ComponentModel
Imports System.IO.Abstractions

Namespace Obdedex.MeasurementFramework.Session
''' <summary>
''' Holds one measurement collection plus an id, title and save time. It sets SessionHasChanged when
''' the collection or any item result changes. Dispose also disposes the collection passed in, so
''' the session owns it.
''' </summary>
Public Class MeasurementSession
    Implements INotifyPropertyChanged, IDisposable

    Public Const FileNameProperty As String = "FileName"
    Public Const SessionHasChangedProperty As String = "SessionHasChanged"
    Public Event PropertyChanged As PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    Private _id As Guid
    Private _title As String
    Private _sessionHasChanged As Boolean
    Private _fileName As String = String.Empty
    Private _disposedValue As Boolean
    Private _updatedAt As DateTime
    Private ReadOnly _saver As New SessionSaver
    Private ReadOnly _measurements As MeasurementCollection

    Public Property FileName As String
        Get
            Return _fileName
        End Get
        Private Set(value As String)
            If _fileName <> value Then
                _fileName = value
                OnPropertyChanged(FileNameProperty)
            End If
        End Set
    End Property

    Public ReadOnly Property Measurements As MeasurementCollection
        Get
            Return _measurements
        End Get
    End Property
    Public Property SessionHasChanged As Boolean
        Get
            Return _sessionHasChanged
        End Get
        Private Set(value As Boolean)
            ' Only a real transition raises events, so repeated edits while already changed keep
            ' the first UpdatedAt. UpdatedAt is also stamped when a save resets the flag to False.
            If value <> _sessionHasChanged Then
                _sessionHasChanged = value
                OnPropertyChanged(SessionHasChangedProperty)
                _updatedAt = DateTime.Now
                OnPropertyChanged(NameOf(UpdatedAt))
            End If
        End Set
    End Property

    Public ReadOnly Property UpdatedAt As DateTime
        Get
            Return _updatedAt
        End Get
    End Property

    ''' <summary>
    ''' Has this class been disposed of?
    ''' </summary>

    Public ReadOnly Property IsDisposed As Boolean
        Get
            Return _disposedValue
        End Get
    End Property

    ''' <summary>
    ''' Return true if a file for a thread is active
    ''' </summary>

    Public ReadOnly Property FileHandlingIsActive As Boolean
        Get
            Return _saver.FileHandlingIsActive
        End Get
    End Property

    Public ReadOnly Property Id As Guid
        Get
            Return _id
        End Get
    End Property

    Public Overridable Property Title() As String
        Get
            Return _title
        End Get
        Set(ByVal Value As String)
            ' String <> treats Nothing and "" as equal, so switching between them does not mark
            ' the session changed.
            If Value <> _title Then
                _title = Value
                SessionHasChanged = True
            End If
        End Set
    End Property
    ''' <summary>
    ''' Constructor
    ''' </summary>

    Public Sub New()
        Me.New(New MeasurementCollection, "", "")
    End Sub

    ''' <summary>
    ''' Constructor
    ''' </summary>
    ''' <param name="measurements"></param>
    ''' <param name="fileName"></param>

    Public Sub New(ByVal measurements As MeasurementCollection, ByVal fileName As String)
        Me.New(measurements, fileName, "")
    End Sub

    ''' <summary>
    ''' Constructor
    ''' </summary>
    ''' <param name="measurements"></param>
    ''' <param name="fileName"></param>
    ''' <param name="title"></param>

    Public Sub New(ByVal measurements As MeasurementCollection, ByVal fileName As String, ByVal title As String)
        Me.New(measurements, fileName, title, Guid.NewGuid, DateTime.Now)
    End Sub

    ''' <summary>
    ''' Constructor
    ''' </summary>
    ''' <param name="measurements"></param>
    ''' <param name="fileName"></param>
    ''' <param name="title"></param>
    ''' <param name="id"></param>
    ''' <param name="updatedAt"></param>

    Public Sub New(ByVal measurements As MeasurementCollection, ByVal fileName As String, ByVal title As String, ByVal id As Guid, ByVal updatedAt As DateTime)
        If measurements Is Nothing Then
            Throw New ArgumentNullException("measurements")
        End If
        ' Nothing for a Guid is Guid.Empty. An empty id is replaced so every session has a usable
        ' id.
        If id = Nothing Then
            id = Guid.NewGuid()
        End If

        _id = id
        ' The collection passed in is kept, not copied. The session listens to it and disposes it.
        _measurements = measurements
        _fileName = If(fileName, "")
        _title = If(title, "")
        ' Set directly so that constructing a session raises no change events and does not mark it
        ' changed.
        _updatedAt = updatedAt

        ' the measurement session is being changed according to change of measurements collection
        AddEventHandler()
    End Sub

    ''' <summary>
    ''' Opens a saved session with a filename and large file support
    ''' </summary>
    ''' <param name="fileName"></param>

    Public Shared Function Open(ByVal fileName As String) As MeasurementSession
        ' Large file support extracts the collection to a temporary file instead of into memory.
        Return Open(fileName, True)
    End Function

    ''' <summary>
    ''' Opens a saved session with a filename and alternatively it supports large files
    ''' </summary>
    ''' <param name="fileName"></param>
    ''' <param name="largeFileSupport"></param>

    Public Shared Function Open(ByVal fileName As String, ByVal largeFileSupport As Boolean) As MeasurementSession
        Return Open(New FileSystem, fileName, largeFileSupport)
    End Function

    ''' <summary>
    ''' Opens a saved session with a filesystem and large file support
    ''' </summary>
    ''' <param name="fileSystem"></param>
    ''' <param name="fileName"></param>
    ''' <remarks>Use this call for UnitTests with a filesys (Mockfilesys)</remarks>

    Public Shared Function Open(ByVal fileSystem As IFileSystem, ByVal fileName As String) As MeasurementSession
        Return SessionLoader.Load(fileSystem, fileName)
    End Function

    ''' <summary>
    ''' Opens a saved session with a filesystem and alternatively it supports large files
    ''' </summary>
    ''' <param name="fileSystem"></param>
    ''' <param name="fileName"></param>
    ''' <param name="largeFileSupport"></param>

    Public Shared Function Open(ByVal fileSystem As IFileSystem, ByVal fileName As String, ByVal largeFileSupport As Boolean) As MeasurementSession
        Return SessionLoader.Load(fileSystem, fileName, largeFileSupport)
    End Function

    ''' <summary>
    ''' Save with a new file name
    ''' </summary>
    ''' <param name="newFileName"></param>

    Public Sub SaveAs(ByVal fileSystem As IFileSystem, ByVal newFileName As String, additionalCollections As Dictionary(Of String, List(Of Tuple(Of String, String))))
        ' The zip is written first. If that throws, the changed flag and FileName keep their old
        ' values.
        _saver.SaveAsZip(fileSystem, Me, newFileName, additionalCollections)
        SessionHasChanged = False
        FileName = newFileName
    End Sub

    ''' <summary>
    ''' Save with a new file name
    ''' </summary>
    ''' <param name="newFileName"></param>

    Public Sub SaveAs(ByVal fileSystem As IFileSystem, ByVal newFileName As String)
        _saver.SaveAsZip(fileSystem, Me, newFileName, Nothing)
        SessionHasChanged = False
        FileName = newFileName
    End Sub
    ''' <summary>
    ''' Save with the actually used file name
    ''' </summary>

    Public Sub Save()
        Save(New FileSystem)
    End Sub

    ''' <summary>
    ''' Save with the actually used file name
    ''' </summary>

    Public Sub Save(ByVal fileSystem As IFileSystem)
        ' A session that was never saved has no file name and must go through SaveAs. An unchanged
        ' session is not written again.
        If String.IsNullOrEmpty(FileName) Then Throw New MeasurementSessionNoFilenameException("FileName is not set. Use 'Save As' instead.")
        If SessionHasChanged Then
            SaveAs(fileSystem, FileName)
        End If
    End Sub

    ' private

    Private Sub AddEventHandler()
        ' Item result changes mark the session changed just like adding or removing items.
        AddHandler _saver.PropertyChanged, AddressOf SaverPropertyChanged
        AddHandler _measurements.CollectionChanged, AddressOf MeasurementsCollectionChanged
        AddHandler _measurements.ResultInAnyMeasurementItemChanged, AddressOf MeasurementsCollectionChanged
    End Sub

    Private Sub MeasurementsCollectionChanged(sender As Object, e As EventArgs)
        SessionHasChanged = True
    End Sub

    Private Sub OnPropertyChanged(ByVal name As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(name))
    End Sub

    ' property changed event of session saver: forward only changed file handling
    Private Sub SaverPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        ' The same event args are passed on, so listeners see the property name
        ' FileHandlingIsActive, which this class also exposes.
        If e.PropertyName = NameOf(_saver.FileHandlingIsActive) Then
            RaiseEvent PropertyChanged(Me, e)
        End If
    End Sub

    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me._disposedValue Then
            If disposing Then
                If _measurements Is Nothing = False Then
                    RemoveEventHandler()
                    _measurements.Dispose()
                End If
                ' Detached here as well, so the saver handler is released even without a
                ' measurement collection.
                RemoveHandler _saver.PropertyChanged, AddressOf SaverPropertyChanged
            End If
        End If

        ' Set even when disposing is False, so a later Dispose call does nothing.
        Me._disposedValue = True
    End Sub
    ''' <summary>
    ''' remove event handler from measurements collection assigned in constructor
    ''' </summary>

    Private Sub RemoveEventHandler()
        RemoveHandler _measurements.CollectionChanged, AddressOf MeasurementsCollectionChanged
        RemoveHandler _measurements.ResultInAnyMeasurementItemChanged, AddressOf MeasurementsCollectionChanged
        RemoveHandler _saver.PropertyChanged, AddressOf SaverPropertyChanged
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        'do not modify. put clean up code in dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
End Class
End Namespace
