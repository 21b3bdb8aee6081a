' Holds a modifiable viewing profile whose item list is replaced as a whole by SetIdentifier,
' which is how AutomaticProfileAdjuster writes its results into it. SetIdentifier compares the
' incoming triples with the current items position by position, and it rewrites InternalItems only
' when they differ.
Imports System.Runtime.Serialization
Imports Obdedex.MeasurementFramework.Types

Namespace Obdedex.MeasurementFramework.Profiles
    ''' <summary>
    ''' A viewing profile that can be changed automatically, according to the measurements or other information.
    ''' </summary>
    <Serializable, DataContract([Namespace]:="http://ns.obdedex.de/MMF/", Name:="AutoProfile")>
    Public Class AutoProfile
        Inherits ModifiableViewingProfile

        Public Sub New(data As ViewingProfileData)
            MyBase.New(data)
        End Sub

        Public Sub New(name As String)
            MyBase.New(name)
        End Sub

        Public Sub New()
            MyBase.New()
        End Sub

        Public Sub SetIdentifier(itemIdentifierTriples As IEnumerable(Of MeasurementItemIdentifierTriple))
            If Not CollectionsAreEqual(itemIdentifierTriples,
                                       InternalItems) Then
                ' The list is cleared and refilled only when the contents differ, so passing an
                ' identical list causes no collection change.
                InternalItems.ClearWithoutNotify()
                InternalItems.AddRange(itemIdentifierTriples)
            End If
        End Sub

        Private Function CollectionsAreEqual(left As IEnumerable(Of MeasurementItemIdentifierTriple),
                                             right As IEnumerable(Of MeasurementItemIdentifierTriple)) As Boolean
            ' Equality depends on position. A length mismatch returns False before any element is
            ' compared, and [A, B] against [B, A] returns False at index 0.
            If left.Count <> right.Count Then Return False
            For index = 0 To left.Count - 1
                If Not left.ElementAtOrDefault(index).Equals(right.ElementAtOrDefault(index)) Then Return False
            Next
            Return True
        End Function
    End Class
End Namespace
