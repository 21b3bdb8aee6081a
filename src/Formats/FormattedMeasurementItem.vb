Imports System
Imports System.ComponentModel
Imports System.Globalization
Imports System.Text

Namespace Obdedex.MeasurementFramework.Formats

    ''' <summary> 
    ''' This class represents a (formatted) representation of a MeasurementItem
    ''' a given Format is used for formatting a given MeasurementItem, the culture 
    ''' is used for number/date formatting.
    ''' </summary>
    Public MustInherit Class FormattedMeasurementItem
        Implements IDisposable
        Implements Common.IPropertyChanged

        Public Event PropertyChanged As PropertyChangedEventHandler Implements Common.IPropertyChanged.PropertyChanged

        ''' <summary>
        ''' Gets the format.
        ''' </summary>
        Public ReadOnly Property Format() As Format
            Get
                Return _format
            End Get
        End Property

        Private _format As Format

        ''' <summary>
        ''' Gets the formatted measurement item.
        ''' </summary>
        Public Property Item() As Measurement.MeasurementItem
            Get
                Return _item
            End Get
            Protected Set(value As Measurement.MeasurementItem)
                _item = value
            End Set
        End Property

        Private _item As Measurement.MeasurementItem

        ''' <summary>
        ''' Gets the culture.
        ''' </summary>
        Public ReadOnly Property Culture() As CultureInfo
            Get
                Return _culture
            End Get
        End Property

        Private ReadOnly _culture As CultureInfo

        ''' <summary>
        ''' Initializes a new instance of the <see cref="FormattedMeasurementItem" /> class.
        ''' </summary>
        ''' <param name="format">The format to be used for formatting.</param>
        ''' <param name="item">The measurement item.</param>
        ''' <param name="culture">The culture.</param>
        ''' <exception cref="System.ArgumentNullException">culture</exception>
        Protected Sub New(format As Format,
                          item As Measurement.MeasurementItem,
                          culture As CultureInfo)

            ' All checks run before any field is set or any handler is attached. Culture is
            ' checked first, so when several arguments are Nothing the culture error is the one
            ' thrown.
            If culture Is Nothing Then
                Throw New ArgumentNullException("culture")
            End If
            If format Is Nothing Then
                Throw New ArgumentNullException("format")
            End If
            If item Is Nothing Then
                Throw New ArgumentNullException("item")
            End If

            _format = format
            _item = item
            _culture = culture

            ' This subscription keeps the item reachable from the format until Dispose removes it.
            AddHandler _format.PropertyChanged, AddressOf OnFormatPropertyChanged
        End Sub

        ''' <summary>
        ''' Empty hook. Subclasses override it to react when the format changes.
        ''' </summary>
        Protected Overridable Sub OnFormatPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
        End Sub

        Protected Sub OnPropertyChanged(e As PropertyChangedEventArgs) Implements Common.IPropertyChanged.OnPropertyChanged
            RaiseEvent PropertyChanged(Me, e)
        End Sub

        ''' <summary>
        ''' Returns a <see cref="System.String" /> that represents this instance.
        ''' </summary>
        ''' <returns>
        ''' A <see cref="System.String" /> that represents this instance.
        ''' </returns>
        Public Overrides Function ToString() As String
            Dim builder As New StringBuilder()
            ' Every link in this chain must be non-Nothing, down to each label resource, or
            ' ToString throws.
            With Item.IdentifierTriple
                builder.Append(.ItemType.LabelResource.LabelLong)
                builder.Append(" (")
                builder.Append(.SensorType.LabelResource.LabelShort)
                builder.Append(", ")
                builder.Append(.DeviceType.LabelResource.LabelShort)
                builder.Append(")")
            End With
            Return builder.ToString()
        End Function

#Region " IDisposable "
        'Dies überprüft, ob sich bereits Ressourcen gelöst wurden.
        Private _disposedValue As Boolean = False

        ' IDisposable
        Protected Overridable Sub Dispose(disposing As Boolean)
            If Not _disposedValue Then
                If disposing Then
                    ' The handler is removed before the field is swapped. Once _format points at
                    ' Format.Empty, the RemoveHandler would target the wrong instance and the
                    ' original format would keep this item alive.
                    RemoveHandler _format.PropertyChanged, AddressOf OnFormatPropertyChanged
                    _format = Format.Empty()
                End If
            End If
            ' The flag is set even when disposing is False. A later Dispose(True) then never
            ' removes the format handler.
            Me._disposedValue = True
        End Sub

        ' Dieser Code wird von Visual Basic hinzugefügt, um das Dispose-Muster richtig zu implementieren.
        Public Sub Dispose() Implements IDisposable.Dispose
            ' Ändern Sie diesen Code nicht. Fügen Sie oben in Dispose(disposing As Boolean) Bereinigungscode ein.
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region

    End Class

End Namespace
