Imports Obdedex.MeasurementFramework.Common
Imports Obdedex.MeasurementFramework.Types

Namespace Obdedex.MeasurementFramework.Profiles
    ''' <summary>
    ''' Collects data for the creation of a new <see cref="ViewingProfile"/>.
    ''' </summary>
    Public Class ViewingProfileData
        ''' <summary>
        ''' Measurement items inside of the <see cref="ViewingProfile"/>.
        ''' </summary>
        Public Property Items As ObservableCollectionAddRange(Of MeasurementItemIdentifierTriple)

        ''' <summary>
        ''' Unique identifier of the profile that is loaded.
        ''' </summary>
        Public Property Id As Guid

        ''' <summary>
        ''' Number of rows of the <see cref="ViewingProfile"/>.
        ''' Integer that specifies the number of rows in the viewing profile.
        ''' </summary>
        Public Property RowCount As Integer

        ''' <summary>
        ''' Number of Columns of the <see cref="ViewingProfile"/>.
        ''' Integer that specifies the number of columns of the viewing profile.
        ''' </summary>
        Public Property ColumnCount As Integer

        ''' <summary>
        ''' Name of the profile.
        ''' </summary>
        Public Property Name As String

        ''' <summary>
        ''' Initializes the <see cref="ViewingProfileData"/> Items and Id.
        ''' </summary>
        Public Sub New()
            ' A plain holder with no validation. Each instance gets its own empty item collection
            ' and a fresh Id.
            Items = New ObservableCollectionAddRange(Of MeasurementItemIdentifierTriple)()
            Id = Guid.NewGuid()
            ' Unless the caller sets other values, profiles start as a 2 x 2 grid.
            RowCount = 2
            ColumnCount = 2
        End Sub

        ''' <summary>
        ''' Initializes the <see cref="ViewingProfileData"/> Items and Id.
        ''' </summary>
        Public Sub New(name As String)
            ' Same defaults as the parameterless constructor, with a name added.
            Items = New ObservableCollectionAddRange(Of MeasurementItemIdentifierTriple)()
            Id = Guid.NewGuid()
            RowCount = 2
            ColumnCount = 2
            Me.Name = name
        End Sub

        ''' <summary>
        ''' Initializes the <see cref="ViewingProfileData"/> Items and Id.
        ''' </summary>
        Public Sub New(name As String,
                       id As Guid)
            Items = New ObservableCollectionAddRange(Of MeasurementItemIdentifierTriple)()
            Me.Id = Guid.NewGuid()
            RowCount = 2
            ColumnCount = 2
            Me.Name = name
            ' This overwrites the Guid generated above, so the passed id is the one kept.
            Me.Id = id
        End Sub
    End Class
End Namespace
