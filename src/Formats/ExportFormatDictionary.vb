Imports Obdedex.MeasurementFramework.Measurement

Namespace Obdedex.MeasurementFramework.Formats

    ''' <summary>
    ''' Format dictionary for exports and lists: a numeric item without a stored format gets its
    ''' standard format with ScaleMode Fix, so its value is shown unscaled in the unit it is stored
    ''' in (the same unit for every row), instead of with a prefix chosen per value.
    ''' </summary>
    Public Class ExportFormatDictionary
        Inherits FormatDictionary

        ''' <summary>
        ''' A stored format is returned as it is. Otherwise the result's standard format, a new
        ''' instance per call, set to the fixed scale when it is a format with a unit.
        ''' </summary>
        Default Public Overrides ReadOnly Property Format(item As MeasurementItem) As Format
            Get
                Dim found As Format = MyBase.Format(item)
                If Me.Contains(item) Then Return found

                Dim formatWithUnit = TryCast(found, FormatWithUnit)
                If formatWithUnit IsNot Nothing Then
                    formatWithUnit.ScaleMode = Units.ScaleMode.Fix
                End If
                Return found
            End Get
        End Property

    End Class

End Namespace
