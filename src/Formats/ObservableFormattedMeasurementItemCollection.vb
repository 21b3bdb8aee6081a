Namespace Obdedex.MeasurementFramework.Formats
    ''' <summary>
    ''' Observable list of formatted items for string display, filled in bulk by the ROI value
    ''' calculation. Dispose also disposes the formatted items it holds.
    ''' </summary>
    Public Class ObservableFormattedMeasurementItemCollection
        Inherits Common.ObservableCollectionAddRange(Of FormattedMeasurementItemForStringRepresentation)

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then
                For Each formattedItem In Me.Items
                    formattedItem.Dispose()
                Next
            End If
            MyBase.Dispose(disposing)
        End Sub

    End Class
End Namespace
