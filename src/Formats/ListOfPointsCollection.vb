' Holds several lists of points, gives the collection value equality, and supplies a string for
' the debugger. Equals and GetHashCode both rest on the list counts, so equal collections share a
' hash code.
Imports System.Collections.ObjectModel
Imports System.Globalization
Imports System.Windows

Namespace Obdedex.MeasurementFramework.Formats
<DebuggerDisplay("{ToStringDebug}")>
Public Class ListOfPointsCollection
    Inherits Collection(Of Collection(Of Point))

    Public Overrides Function Equals(obj As Object) As Boolean
        Dim otherList = TryCast(obj, ListOfPointsCollection)
        If otherList Is Nothing Then Return False
        If Not Count = otherList.Count Then Return False

        Return AreAllInnerListsEqualTo(otherList)
    End Function

    ''' <summary>
    ''' Compares the inner lists position by position. Point equality compares X and Y, so lists
    ''' holding the same points in a different order are unequal.
    ''' </summary>
    Private Function AreAllInnerListsEqualTo(otherList As ListOfPointsCollection) As Boolean
        For index As Integer = 0 To Count - 1
            Dim innerList = Me(index)
            Dim otherInnerList As Collection(Of Point) = otherList(index)
            If Not innerList.Count = otherInnerList.Count Then Return False

            If Not innerList.SequenceEqual(otherInnerList) Then Return False
        Next

        Return True
    End Function

    ''' <summary>
    ''' XORs the outer count with the point counts of the first and last lists. Example: three
    ''' lists, the first with 4 points and the last with 2, give 3 Xor 4 Xor 2 = 5. With a single
    ''' list, its count cancels itself and only the outer count remains.
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
        If Not Count = 0 AndAlso Me.First IsNot Nothing AndAlso Me.Last IsNot Nothing Then
            Return Me.Count.GetHashCode Xor
                   Me.First.Count.GetHashCode Xor
                   Me.Last.Count.GetHashCode
        Else
            Return Me.Count.GetHashCode
        End If
    End Function

    Friend Function ToStringDebug() As String
        Dim rtn = MyBase.ToString()
        rtn = rtn & " Count: " & Count & ", Content: "
        For Each item As Collection(Of Point) In Me
            rtn &= "{"
            For Each point In item
                ' Invariant culture keeps the decimal separator a period, whatever the current
                ' culture is.
                rtn &= String.Format(CultureInfo.InvariantCulture, "({0},{1}),", point.X, point.Y)
            Next
            rtn &= "}, "
        Next

        Return rtn
    End Function

End Class

End Namespace
