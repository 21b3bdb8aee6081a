Imports Obdedex.MeasurementFramework.Formats

Namespace Obdedex.MeasurementFramework.Formats

    Public NotInheritable Class StandardFormatFactory

#Region "Public Static Properties "
        ''' <summary>
        ''' Created on first read of StandardFormats and then returned unchanged on every later
        ''' read.
        ''' </summary>
        Private Shared _formats As FormatDictionary

        ''' <summary>
        ''' List of general formats like progress, text, boolean, ...
        ''' </summary>
        ''' <value>A new FormatDictionary</value>
        ''' <returns>Known formats</returns>
        Public Shared ReadOnly Property StandardFormats As FormatDictionary
            Get
                ' Lazy creation means no dictionary exists until a caller first asks for it.
                If (_formats Is Nothing) Then
                    _formats = New Formats.FormatDictionary()
                End If
                Return _formats
            End Get
        End Property

        ''' <summary>
        ''' Collection of the known unit conversions.
        ''' </summary>
        ''' <returns>A collection with all known common measuremt units.</returns>
        ''' <remarks>This collection is useful for user interfaces and text parsers.</remarks>
        Public Shared ReadOnly Property UnitConverconversions As UnitConversionCollection
            Get
                ' Same lazy pattern as StandardFormats: one collection is built on first access
                ' and shared afterwards.
                If (_units Is Nothing) Then
                    _units = New UnitConversionCollection()
                End If
                Return _units
            End Get
        End Property
#End Region

#Region "Private Fields"
        Private Shared _units As UnitConversionCollection

#End Region

#Region "Private Constructor"
        ''' <summary>
        ''' The private constructor means the class is only used through its shared members.
        ''' </summary>
        Private Sub New()

        End Sub
#End Region

    End Class

End Namespace
