Namespace Obdedex.MeasurementFramework.Formats
    ''' <summary>
    ''' Maps the real values of a view group onto a fixed integer scale, so that groups of
    ''' different units can share one vertical axis. 0 stays 0, the original maximum becomes
    ''' +1 000 000 000 and the original minimum −1 000 000 000; the positive and the negative side
    ''' are scaled separately.
    ''' </summary>
    Public Class ValueNormalizer
        ''' <summary>
        ''' The normalized value of the original maximum (and, negated, of the original minimum).
        ''' </summary>
        Friend Const NormalizedBound As Integer = 1000000000

        Private ReadOnly _view As ViewGroupData

        ''' <summary>
        ''' Creates a normalizer for the given view. The view is read on every conversion, because
        ''' the normalizer is created before the view has its original view.
        ''' </summary>
        Public Sub New(view As ViewGroupData)
            Me._view = view
        End Sub

        ''' <summary>
        ''' Gets the view whose range defines the scale: the original view, or the view itself if
        ''' it has none.
        ''' </summary>
        Private ReadOnly Property ReferenceView As ViewGroupData
            Get
                If Me._view.OriginalView IsNot Nothing Then
                    Return Me._view.OriginalView
                End If
                Return Me._view
            End Get
        End Property

        ''' <summary>
        ''' Converts a real value into the normalized scale. Values beyond the original range are
        ''' limited to ±1 000 000 000; a side of the range without extent (e.g. no negative part)
        ''' maps every value on that side to its bound.
        ''' </summary>
        Public Function GetNormalizedValue(real As Double) As Integer
            If real = 0 OrElse Double.IsNaN(real) Then
                Return 0
            End If

            Dim reference = Me.ReferenceView
            Dim normalized As Double
            If real > 0 Then
                If reference.MaxValue <= 0 Then
                    Return NormalizedBound
                End If
                normalized = real / reference.MaxValue * NormalizedBound
            Else
                If reference.MinValue >= 0 Then
                    Return -NormalizedBound
                End If
                normalized = real / -reference.MinValue * NormalizedBound
            End If

            If normalized > NormalizedBound Then
                Return NormalizedBound
            End If
            If normalized < -NormalizedBound Then
                Return -NormalizedBound
            End If
            Return CInt(Math.Round(normalized))
        End Function

        ''' <summary>
        ''' Converts a normalized value back into a real value. Normalized values beyond
        ''' ±1 000 000 000 give values beyond the original range.
        ''' </summary>
        Public Function GetRealValue(normalized As Integer) As Double
            If normalized = 0 Then
                Return 0.0
            End If

            Dim reference = Me.ReferenceView
            If normalized > 0 Then
                If reference.MaxValue <= 0 Then
                    Return 0.0
                End If
                Return CDbl(normalized) / NormalizedBound * reference.MaxValue
            End If

            If reference.MinValue >= 0 Then
                Return 0.0
            End If
            Return CDbl(normalized) / NormalizedBound * -reference.MinValue
        End Function
    End Class
End Namespace
