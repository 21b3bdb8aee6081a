' Builds a semicolon-separated text table that sets original and updated measurement results side
' by side. GetAppendix writes one header row, then calls BuildLine once for each (original,
' updated) pair in list order. BuildLine uses GetUnit to fill each unit cell.
Imports System.Text
Imports Obdedex.MeasurementFramework.Measurement

Namespace Obdedex.MeasurementFramework.Values
    Public Class InternalAppendixBuilder

        Private Const CellDivisor As String = ";"

        Public Shared Function GetAppendix(itemsToBackup As List(Of Tuple(Of MeasurementItem, MeasurementItem))) As String
            ' A null list throws, and an empty list returns an empty string with no header row.
            If itemsToBackup Is Nothing Then Throw New ArgumentNullException("itemsToBackup")
            If itemsToBackup.Count = 0 Then Return ""

            Dim stringTable = New StringBuilder()
            BuildHeader(stringTable)

            For Each item As Tuple(Of MeasurementItem, MeasurementItem) In itemsToBackup
                BuildLine(item, stringTable)
            Next

            Return stringTable.ToString()
        End Function

        Private Shared Sub BuildHeader(stringTable As StringBuilder)
            stringTable.AppendLine("Identifier" & CellDivisor & "Original" & CellDivisor & "OriginalUnit" & CellDivisor & "Updated" & CellDivisor & "UpdatedUnit")
        End Sub

        ''' <summary>
        '''     Appends one line to the datatable
        ''' </summary>
        ''' <param name="item">The item containing original and updated MeasurementItems</param>
        ''' <param name="stringTable">The string of that table</param>
        Private Shared Sub BuildLine(item As Tuple(Of MeasurementItem, MeasurementItem), stringTable As StringBuilder)
            Dim originalMi As MeasurementItem = item.Item1
            Dim alteredMi As MeasurementItem = item.Item2

            ' The identifier comes only from the original item. It joins its device, item and
            ' sensor label identifiers with "/".
            Dim identifierString As String = originalMi.IdentifierTriple.DeviceType.LabelResource.Identifier & "/" & originalMi.IdentifierTriple.ItemType.LabelResource.Identifier & "/" & originalMi.IdentifierTriple.SensorType.LabelResource.Identifier
            Dim originalString As String = originalMi.Result.Data.ToString
            Dim alteredString As String = alteredMi.Result.Data.ToString

            Dim originalUnit As String = GetUnit(originalMi)
            Dim alteredUnit As String = GetUnit(alteredMi)

            ' Writes the five cells in the same order as the header columns.
            stringTable.AppendLine(identifierString & CellDivisor & originalString & CellDivisor & originalUnit & CellDivisor & alteredString & CellDivisor & alteredUnit)
        End Sub

        Private Shared Function GetUnit(item As MeasurementItem) As String
            ' Only ValueOfDouble results have a unit, so other result types leave the unit cell
            ' empty. The symbol uses scale factor 0, which means prefix symbol plus unit symbol.
            If TypeOf item.Result Is Values.ValueOfDouble Then
                Dim valueOfDouble As ValueOfDouble = TryCast(item.Result, ValueOfDouble)

                If valueOfDouble IsNot Nothing Then
                    Return valueOfDouble.Unit.SymbolForPrefixAndUnit()
                End If
            End If

            Return ""
        End Function

    End Class
End Namespace
