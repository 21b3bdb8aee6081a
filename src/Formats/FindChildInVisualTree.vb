Imports System.Windows
Imports System.Windows.Media

Namespace Obdedex.MeasurementFramework.Formats
    ''' <summary>
    ''' Searches the visual tree below an element.
    ''' </summary>
    Public NotInheritable Class FindChildInVisualTree

        Private Sub New()
        End Sub

        ''' <summary>
        ''' Returns the first descendant of type T whose Name is childName, searched depth first in
        ''' child order, or Nothing. With an empty childName the first descendant of type T is
        ''' returned. A template must already be applied for its elements to be found.
        ''' </summary>
        Public Shared Function FindChild(Of T As DependencyObject)(parent As DependencyObject, childName As String) As T
            If parent Is Nothing Then Return Nothing

            For i As Integer = 0 To VisualTreeHelper.GetChildrenCount(parent) - 1
                Dim child As DependencyObject = VisualTreeHelper.GetChild(parent, i)

                If TypeOf child Is T AndAlso IsNamed(child, childName) Then
                    Return DirectCast(child, T)
                End If

                Dim found As T = FindChild(Of T)(child, childName)
                If found IsNot Nothing Then
                    Return found
                End If
            Next

            Return Nothing
        End Function

        Private Shared Function IsNamed(element As DependencyObject, childName As String) As Boolean
            If String.IsNullOrEmpty(childName) Then Return True
            Dim frameworkElement = TryCast(element, FrameworkElement)
            Return frameworkElement IsNot Nothing AndAlso frameworkElement.Name = childName
        End Function

    End Class
End Namespace
