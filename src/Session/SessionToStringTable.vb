Imports System.Globalization
Imports System.Threading
Imports System.Collections.ObjectModel
Imports Obdedex.MeasurementFramework.Measurement
Imports Obdedex.MeasurementFramework.Types
Imports Obdedex.MeasurementFramework.Converters

Namespace Obdedex.MeasurementFramework.Session
    ''' <summary>
    ''' Converts a set of measurements that shall be exported into a two-dimensional list of lists of strings.
    ''' Only the values with the corresponding measurement item type identifier triple are exported.
    ''' </summary>
    Public Class SessionToStringTable
        Private Shared ReadOnly ItemToValueConverter As New MeasurementItemToFixScaleValue
        Private Shared ReadOnly ItemToUnitConverter As New MeasurementItemToFixScaleUnit
        Private Shared ReadOnly Log As New Global.Obdedex.LogWrapper.Logger("Obdedex.MeasurementFramework.Session.SessionToStringTable")

        ''' <summary>
        ''' Stored by reference and enumerated again on every Convert call, so later changes to the
        ''' source show up in the next result.
        ''' </summary>
        Private ReadOnly _measurements As IEnumerable(Of SingleMeasurement)
        Private _triples As Collection(Of MeasurementItemIdentifierTriple)
        Private _includeHeader As Boolean
        Private _lines As Collection(Of Collection(Of String))
        Private _headerNameLine As Collection(Of String)
        Private _headerSensorLine As Collection(Of String)
        Private _headerUnitLine As Collection(Of String)
        Private _currentLine As Collection(Of String)
        ''' <summary>
        ''' These fields hold per-call state for Convert, so one instance must not run Convert on
        ''' several threads at once.
        ''' </summary>
        Private _culture As CultureInfo

        ''' <summary>
        ''' Creates a new converter instance. If the triples only contain a certain wave type, no wave values are exported
        ''' since they cannot be represented in a single cell. Exporting only a special value of a wave category is also not
        ''' implemented, e.g. exporting only the ShuntCurrent monotonic wave type but not any other monotonic wave measurement item type.
        ''' </summary>
        ''' <param name="measurements">The measurements that should be exported. May not be <c>null</c>.</param>
        ''' <param name="triples">The triples that should be exported. May not be <c>null</c>.</param>
        ''' <exception cref="ArgumentNullException">An input parameter is null.</exception>
        Public Sub New(ByVal measurements As IEnumerable(Of SingleMeasurement), ByVal triples As IEnumerable(Of MeasurementItemIdentifierTriple))
            VerifyInput(measurements, triples)

            Me._measurements = measurements
            ' The triples are copied because ExcludeWaveTriples replaces the list, and the
            ' caller's collection must stay unchanged. Column i of every line belongs to
            ' _triples(i).
            Me._triples = CopyList(triples)

            ExcludeWaveTriples()
        End Sub

        Private Function CopyList(ByVal input As IEnumerable(Of MeasurementItemIdentifierTriple)) As Collection(Of MeasurementItemIdentifierTriple)
            CopyList = New Collection(Of MeasurementItemIdentifierTriple)
            For Each triple In input
                CopyList.Add(triple)
            Next
        End Function

        Private Sub VerifyInput(ByVal measurements As IEnumerable(Of SingleMeasurement), ByVal triples As IEnumerable(Of MeasurementItemIdentifierTriple))
            If measurements Is Nothing Then
                Throw New ArgumentNullException("measurements")
            End If
            If triples Is Nothing Then
                Throw New ArgumentNullException("triples")
            End If
        End Sub

        Private Sub ExcludeWaveTriples()
            Dim newTriples As New Collection(Of MeasurementItemIdentifierTriple)

            For Each triple In _triples
                ' IsNot compares references, so a triple is dropped only when its category is the
                ' same object as StandardItemTypeCategories.Wave.
                If triple.ItemType.Category IsNot StandardItemTypeCategories.Wave Then
                    newTriples.Add(triple)
                End If
            Next
            Me._triples = newTriples
        End Sub

        ''' <summary>
        ''' Converts the data to a two-dimensional list of lists of strings.
        ''' </summary>
        ''' <param name="includeHeader">Indicates whether the header should be included.</param>
        ''' <param name="culture">The culture to convert the values with.</param>
        ''' <returns>A two-dimensional list of strings.</returns>
        ''' <remarks>
        ''' Values with a duration equal to zero or values with a converter error are not exported (exported as string.Empty).
        ''' </remarks>
        Public Function Convert(ByVal includeHeader As Boolean, ByVal culture As System.Globalization.CultureInfo) As Collection(Of Collection(Of String))
            Dim previousCulture As CultureInfo

            Me._culture = culture
            ' The thread culture is switched as well as passed to the converter, so
            ' culture-dependent formatting inside the conversion uses the same culture. The
            ' Finally restores it even when a conversion throws.
            previousCulture = Thread.CurrentThread.CurrentCulture
            Thread.CurrentThread.CurrentCulture = culture
            Try
                Me._includeHeader = includeHeader
                ' A new outer collection on each call keeps an earlier result from being extended
                ' by this one.
                Me._lines = New Collection(Of Collection(Of String))()

                ' With a header the result is three lines (names, sensors, units) followed by one
                ' line per measurement. Without a header there is only one line per measurement.
                If Me._includeHeader Then
                    AddHeader()
                End If
                AddMeasurements()
                Return Me._lines
            Finally
                Thread.CurrentThread.CurrentCulture = previousCulture
            End Try
        End Function

        Private Sub AddHeader()
            CreateHeaderLines()
            AddHeaderTripleColumns()
            AddHeaderColumnsToExport()
        End Sub

        Private Sub CreateHeaderLines()
            _headerNameLine = New Collection(Of String)()
            _headerSensorLine = New Collection(Of String)()
            _headerUnitLine = New Collection(Of String)()
        End Sub

        Private Sub AddHeaderTripleColumns()
            For Each triple In _triples
                _headerNameLine.Add(triple.ItemType.LabelResource.Label)
                _headerSensorLine.Add(triple.SensorType.LabelResource.Label)
                ' Empty placeholder for each column. AddMeasurementUnit fills it later, and each
                ' measurement with a non-empty unit overwrites the previous one, so the last such
                ' measurement wins.
                _headerUnitLine.Add(String.Empty)
            Next
        End Sub

        Private Sub AddHeaderColumnsToExport()
            ' The lines are added by reference, so units filled in while the measurements are
            ' processed still appear in the returned header.
            _lines.Add(_headerNameLine) ' Item types
            _lines.Add(_headerSensorLine) ' Sensor types
            _lines.Add(_headerUnitLine) ' Item type units
        End Sub

        Private Sub AddMeasurements()
            For Each item As SingleMeasurement In _measurements
                AddMeasurement(item)
            Next
        End Sub

        Private Sub AddMeasurement(ByVal item As SingleMeasurement)
            _currentLine = New Collection(Of String)()
            AddMeasurementTriples(item)
            _lines.Add(_currentLine)
        End Sub

        Private Sub AddMeasurementTriples(ByVal item As SingleMeasurement)
            For Each triple In _triples
                AddMeasurementTriple(item, triple)
            Next
        End Sub

        Private Sub AddMeasurementTriple(ByVal item As SingleMeasurement, ByVal triple As MeasurementItemIdentifierTriple)
            ' An empty cell keeps later values in their columns when a measurement lacks a triple.
            If Not item.MeasurementItemCollection.Contains(triple) Then
                _currentLine.Add(String.Empty)
            Else
                Dim it As MeasurementItem = item.MeasurementItemCollection.Item(triple)

                Try
                    _currentLine.Add(CStr(ItemToValueConverter.Convert(it, Nothing, Nothing, _culture)))
                Catch ex As Exception
                    Log.Error("conversionerror", ex)
                    _currentLine.Add(String.Empty)
                End Try

                Try
                    ' Units are looked up only with a header, because _headerUnitLine exists only
                    ' after AddHeader has run.
                    If Me._includeHeader Then
                        AddMeasurementUnit(item, triple)
                    End If
                Catch ex As Exception
                    ' unit is optional. A good cause for failing (e.g. wave type) conversion of the unit are 
                    ' e.g. wave or text item types. Exporting them is in general successful or has no effect.
                    Log.Error("unitconversionerror", ex)
                End Try
            End If
        End Sub

        Private Sub AddMeasurementUnit(ByVal item As SingleMeasurement, ByVal triple As MeasurementItemIdentifierTriple)
            ' IndexOf returns the first match, so with a duplicated triple only the first of those
            ' columns receives a unit.
            Dim index As Integer = _triples.IndexOf(triple)
            Dim it As MeasurementItem = item.MeasurementItemCollection.Item(triple)

            Dim s As String = CStr(ItemToUnitConverter.Convert(it, Nothing, Nothing, Nothing))
            If Not String.IsNullOrEmpty(s) Then
                Me._headerUnitLine(index) = s
            End If
        End Sub

    End Class
End Namespace
