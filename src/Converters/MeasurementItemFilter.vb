' Provides a shared helper that returns the first MeasurementItem of a given ItemType from a
' SingleMeasurement. It returns Nothing when the input is not a SingleMeasurement or holds no item
' of that type.
Imports Obdedex.MeasurementFramework.Measurement
Imports Obdedex.MeasurementFramework.Types

Namespace Obdedex.MeasurementFramework.Converters

    ''' <summary>
    ''' Helper functions to access the MeasurementItemCollection in WPF
    ''' </summary>
    Public NotInheritable Class MeasurementItemFilter

        ''' <summary>
        ''' The private constructor means the class is used only through its shared members.
        ''' </summary>
        Private Sub New()
            ' Static class.
        End Sub

        Public Shared Function Filter(measurement As Object, itemType As ItemType) As MeasurementItem
            Dim singleMeasurement As SingleMeasurement = TryCast(measurement, SingleMeasurement)

            If singleMeasurement Is Nothing Then
                Return Nothing
            End If

#Disable Warning BC42016
            Dim items = singleMeasurement.MeasurementItemCollection(itemType)
#Enable Warning BC42016

            ' The count check guards Item(0) against an empty result, and with several matches
            ' only the first is returned.
            If items.Count = 0 Then
                Return Nothing
            End If

            Return items.Item(0)
        End Function

    End Class

End Namespace
