' Classifies measurements as Mammo, Fluoro or Rad by reading the result values of item types
' supplied at construction, and collects the distinct sensor types of a set of measurements. A
' measurement is Mammo when its single modality item equals the configured mammo string, Fluoro
' when it is not in combo mode and some duration item exceeds 2, and Rad otherwise. Mammo is
' tested first, so it wins over Fluoro. The detection methods are overridable, so subclasses can
' change these rules.
Imports System.Collections.ObjectModel
Imports Obdedex.MeasurementFramework.Types
Imports Obdedex.MeasurementFramework.Values

Namespace Obdedex.MeasurementFramework.Measurement
    Public Class MeasurementCharacteristicEvaluator

        Private ReadOnly _modalityItemType As ItemType
        Private ReadOnly _durationItemType As ItemType
        Private ReadOnly _isComboModeItemType As ItemType
        Private ReadOnly _mammoModalityString As String

        ''' <summary>
        ''' The item types and the mammo string are stored unchanged and decide which items the
        ''' detection methods read.
        ''' </summary>
        Public Sub New(modalityItemType As ItemType,
                       durationItemType As ItemType,
                       isComboModeItemType As ItemType,
                       mammoModalityString As String)
            Me._modalityItemType = modalityItemType
            Me._durationItemType = durationItemType
            Me._isComboModeItemType = isComboModeItemType
            Me._mammoModalityString = mammoModalityString
        End Sub

        Public Overridable Function GetCharacteristic(measurement As SingleMeasurement) _
            As MeasurementCharacteristic

            If IsMammo(measurement) Then
                Return MeasurementCharacteristic.Mammo
            ElseIf IsFluoro(measurement) Then
                Return MeasurementCharacteristic.Fluoro
            Else
                Return MeasurementCharacteristic.Rad
            End If
        End Function

        ''' <summary>
        ''' For a set, Mammo anywhere wins and stops the scan; otherwise any Fluoro gives Fluoro,
        ''' and an empty set gives Rad. For example, Rad, Fluoro, Rad yields Fluoro.
        ''' </summary>
        Public Overridable Function GetCharacteristic(measurements As IEnumerable(Of SingleMeasurement)) _
            As MeasurementCharacteristic

            Dim characteristic = MeasurementCharacteristic.Rad
            For Each measurement As SingleMeasurement In measurements
                If IsFluoro(measurement) Then
                    characteristic = MeasurementCharacteristic.Fluoro
                End If
                If IsMammo(measurement) Then
                    characteristic = MeasurementCharacteristic.Mammo
                    Exit For
                End If
            Next

            Return characteristic
        End Function

        Protected Overridable Function IsFluoro(measurement As SingleMeasurement) As Boolean


            ' Combo mode rules out Fluoro whatever the duration values are.
            If IsComboMode(measurement) Then
                Return False
            End If

            Dim collection As ReadOnlyCollection(Of MeasurementItem) =
                    measurement.MeasurementItemCollection(Me._durationItemType)

            If collection.Count = 0 Then Return False

            For Each item In collection
                Dim value As ValueOfDouble = TryCast(item.Result,
                                                     ValueOfDouble)

                ' Only results of type ValueOfDouble count, and the test is strict: a duration of
                ' 2 is not Fluoro, but 2.5 is.
                If Not value Is Nothing AndAlso value.Data > 2 Then
                    Return True
                End If

            Next
            Return False
        End Function

        Private Function IsComboMode(measurement As SingleMeasurement) As Boolean

            ' Only the first combo-mode item is read, and its result must be a ValueOfBoolean or
            ' the cast throws.
            If measurement.MeasurementItemCollection.ItemTypes.Contains(Me._isComboModeItemType) _
                Then

                Dim isComboModeEnabled _
         As ValueOfBoolean = CType(measurement.MeasurementItemCollection(Me._isComboModeItemType).First.Result,
                                   ValueOfBoolean)
                Return isComboModeEnabled.Data
            End If

            Return False
        End Function

        Protected Overridable Function IsMammo(measurement As SingleMeasurement) As Boolean

            Dim modalityItems As ReadOnlyCollection(Of MeasurementItem) =
                                 measurement.MeasurementItemCollection(Me._modalityItemType)

            ' Exactly one modality item is required; none or several means not Mammo.
            If modalityItems.Count = 0 OrElse
               modalityItems.Count > 1 Then

                Return False
            End If

            Dim dataString As ValueOfString = TryCast(modalityItems.First.Result, ValueOfString)
            If dataString Is Nothing Then
                Return False
            End If

            Return dataString.Data = Me._mammoModalityString

        End Function


        Public Shared Function GetSensors(
            measurements As IEnumerable(Of SingleMeasurement)) _
            As ReadOnlyCollection(Of SensorType)
            ' List.Contains keeps each sensor type once, in the order it is first met.
            Dim result As New List(Of SensorType)
            For Each measurement As SingleMeasurement In measurements
                For Each sensor In measurement.MeasurementItemCollection.SensorTypes
                    If Not result.Contains(sensor) Then
                        result.Add(sensor)
                    End If
                Next
            Next
            Return New ReadOnlyCollection(Of SensorType)(result)
        End Function
    End Class
End Namespace
