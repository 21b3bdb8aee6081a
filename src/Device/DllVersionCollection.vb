Imports System.Collections.ObjectModel

Namespace Obdedex.MeasurementFramework.Device
    Public Class DllVersionCollection
        Inherits ReadOnlyCollection(Of DllVersion)

        ''' <summary>
        ''' Initializes a new instance of the <see cref="ReadOnlyCollection{T}"/> class
        '''     that is a read-only wrapper around the specified <see cref="Collection{T}"/>.
        ''' </summary>
        ''' <param name="list">The <see cref="Collection{T}"/> to wrap.</param>
        Public Sub New(ByVal list As Collection(Of DllVersion))
            ' The given list is wrapped, not copied, so later changes to that list show through
            ' this read-only view.
            MyBase.New(list)
            If list Is Nothing Then
                Throw New ArgumentNullException("list")
            End If
        End Sub
    End Class
End Namespace
