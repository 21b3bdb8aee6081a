' Holds the label affixes for one identifier prefix: the identifier prefix is fixed at
' construction, while the normal, short, long and description prefixes and postfixes are settable
' strings that are never checked.
Namespace Obdedex.MeasurementFramework.Formats.Rendering.ROI.RoiValuesCalculator
    Public Class LabelPostPrefixes

        Public Sub New(ByVal idPrefix As String)
            ' Empty and whitespace-only strings are rejected as well as Nothing, all with
            ' ArgumentNullException.
            If String.IsNullOrWhiteSpace(idPrefix) Then Throw New ArgumentNullException("idPrefix")

            _idPrefix = idPrefix
        End Sub

        Private ReadOnly _idPrefix As String
        Public ReadOnly Property IdPrefix As String
            Get
                Return _idPrefix
            End Get
        End Property
        Public Property NormalPrefix As String
        Public Property ShortPrefix As String
        Public Property LongPrefix As String
        Public Property NormalPostfix As String
        Public Property ShortPostfix As String
        Public Property LongPostfix As String
        Public Property DescriptionPrefix As String
    End Class
End Namespace
