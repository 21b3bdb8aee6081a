' Numbers each measurement of a collection like an outline: one without a MeasurementLink item
' starts the next top-level number, and each linked measurement after it takes the next
' sub-number. The number is stored on the measurement as a string MeasurementHierarchicalIndex
' item through SetOrAddMeasurementItem.
Imports Obdedex.MeasurementFramework.Measurement
Imports Obdedex.MeasurementFramework.Types
Imports Obdedex.MeasurementFramework.Values

Namespace Obdedex.MeasurementFramework.Session
  Public Class HierarchicalIndexBuilder
    ''' <summary>
    ''' Only shared members are used, so no instances are made.
    ''' </summary>
    Private Sub New()
    End Sub

    Public Shared Sub BuildHierarchicalIndices(session As MeasurementCollection)
      For Each measurement As SingleMeasurement In session.Items
        BuildAndAddIndex(session.Items, measurement)
      Next
    End Sub

    ''' <summary>
    ''' Recounts from the start up to the measurement's position, so building a whole collection is
    ''' quadratic in its size.
    ''' </summary>
    Private Shared Sub BuildAndAddIndex(session As SingleMeasurementObservableCollection,
                                        measurement As SingleMeasurement)
      If session Is Nothing OrElse measurement Is Nothing Then
        Return
      End If

      Dim sessionIndex = session.IndexOf(measurement)
      Dim currentHierarchicalFirstIndex = 0
      Dim currentHierarchicalSecondIndex = 0
      ' Example: parent, child, child, parent yields 1, 1.1, 1.2, 2; a child before any parent
      ' yields 0.1, and a measurement not found (IndexOf -1) skips the loop and gets 0.
      For index As Integer = 0 To sessionIndex
        If IsChild(session.Item(index)) Then
          currentHierarchicalSecondIndex += 1
        Else
          currentHierarchicalFirstIndex += 1
          currentHierarchicalSecondIndex = 0
        End If
      Next

      Dim newMeasurementItem = GetMeasurementHierarchicalIndexItem(BuildIndex(currentHierarchicalFirstIndex,
                                                                              currentHierarchicalSecondIndex))
      measurement.SetOrAddMeasurementItem(newMeasurementItem)
    End Sub

    Private Shared Function IsChild(measurement As SingleMeasurement) As Boolean
      Return measurement.MeasurementItemCollection(StandardItemTypes.MeasurementLink).FirstOrDefault() IsNot Nothing
    End Function

    Private Shared Function BuildIndex(hierarchicalFirstIndex As Integer, hierarchicalSecondIndex As Integer) As String
      Dim result = hierarchicalFirstIndex.ToString()
      ' A second index of 0 marks a top-level entry, so no suffix is added.
      If hierarchicalSecondIndex > 0 Then
        result += "." + hierarchicalSecondIndex.ToString()
      End If
      Return result
    End Function

    Private Shared Function GetMeasurementHierarchicalIndexItem(index As String) As MeasurementItem
      Dim triple As New MeasurementItemIdentifierTriple(StandardItemTypes.MeasurementHierarchicalIndex,
                                                        StandardSensorTypes.EmptySensor,
                                                        StandardDeviceTypes.Empty)
      Dim stringValue As New ValueOfString(index)
      Dim result As New MeasurementItem(stringValue, triple)
      Return result
    End Function
  End Class
End Namespace
