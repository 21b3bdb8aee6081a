Namespace Obdedex.MeasurementFramework.Session

    ''' <summary>
    '''     Provides locator service for list of types that need to be registered in serializer.
    ''' </summary>
    Public NotInheritable Class KnownTypesLocator
        Private Sub New()
            'don't allow to create instance
        End Sub

#Region "properties"

        ''' <summary>
        ''' Created lazily by CheckIfInited on first use.
        ''' </summary>
        Private Shared _knownTypes As List(Of Type)

        Public Shared ReadOnly Property KnownTypes() As ObjectModel.ReadOnlyCollection(Of Type)
            Get
                CheckIfInited()
                ' The wrapper does not copy the list, so types added later also appear in
                ' collections returned earlier.
                Return New ObjectModel.ReadOnlyCollection(Of Type)(_knownTypes)
            End Get
        End Property

#End Region

#Region "methods"

        ''' <summary>
        '''     Add type to the list of known types.
        ''' </summary>
        ''' <param name="type"><c>Type</c></param>
        ''' <exception cref="System.ArgumentNullException"></exception>
        Public Shared Sub AddKnownType(type As Type)
            If type Is Nothing Then
                Throw New ArgumentNullException("type")
            End If
            CheckIfInited()
            ' Registering the same type again is a no-op.
            If Not _knownTypes.Contains(type) Then
                _knownTypes.Add(type)
            End If
        End Sub

        Private Shared Sub CheckIfInited()
            If _knownTypes Is Nothing Then
                _knownTypes = New List(Of Type)()
            End If
        End Sub

#End Region
    End Class
End Namespace
