' Abstract base for the classes that load and save session files. It shares the file extensions,
' content identifiers and format version used by those classes. Each instance reports
' FileHandlingIsActive through PropertyChanged. FileHandlingFinished is Shared, so its subscribers
' hear about every instance and stay referenced until they detach.
Imports System.ComponentModel

Namespace Obdedex.MeasurementFramework.Session
    Public MustInherit Class SessionFileHandling
        Implements INotifyPropertyChanged

        Public Const MeasurementSessionVersion As Integer = 1

        Public Const AGold3FileExtension As String = ".agold3"
        Public Const RawGold3FileExtension As String = ".rawgold3"

        Public Const ContentIdRawDataCollection As String = "RawDataCollection"
        Protected Const ContentIdInfo As String = "Info"
        Protected Const ContentIdMeasurementCollection As String = "MeasurementCollection"

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
        Public Shared Event FileHandlingFinished As EventHandler(Of SessionFileHandlingEventArgs)
        Private _fileHandlingIsActive As Boolean
        Public Property FileHandlingIsActive As Boolean
            Get
                Return _fileHandlingIsActive
            End Get
            Protected Set(ByVal value As Boolean)
                _fileHandlingIsActive = value
                ' PropertyChanged fires on every assignment, even when the value does not change.
                OnPropertyChanged("FileHandlingIsActive")
            End Set
        End Property

        Protected Sub OnPropertyChanged(propertyName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End Sub

        ''' <summary>
        ''' Shared so that both subclass instances and static code can raise the one class-wide
        ''' event.
        ''' </summary>
        Protected Shared Sub RaiseFileHandlingFinished(sender As Object, e As SessionFileHandlingEventArgs)
            RaiseEvent FileHandlingFinished(sender, e)
        End Sub
    End Class
End Namespace
