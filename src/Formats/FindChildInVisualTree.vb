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
        ''' child order, or Nothing. A template must already be applied for its elements to be found.
        ''' </summary>
        Public Shared Function FindChild(Of T As DependencyObject)(parent As DependencyObject, childName As String) As T
            For i As Integer = 0 To VisualTreeHelper.GetChildrenCount(parent) - 1
                Dim child As DependencyObject = VisualTreeHelper.GetChild(parent, i)

                If TypeOf child Is T AndAlso TypeOf child Is FrameworkElement AndAlso DirectCast(child, FrameworkElement).Name = childName Then
                    Return DirectCast(child, T)
                End If

                Dim found As T = FindChild(Of T)(child, childName)
                If found IsNot Nothing Then
                    Return found
                End If
            Next

            Return Nothing
        End Function

    End Class
End Namespace
