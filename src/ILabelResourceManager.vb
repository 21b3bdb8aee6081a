Namespace Obdedex.MeasurementFramework
    ''' <summary>
    ''' Source of the label texts of an identifier. LabelResource asks its manager on every read,
    ''' so the texts follow the manager's current culture.
    ''' </summary>
    Public Interface ILabelResourceManager

        ''' <summary>
        ''' The plain label of the identifier.
        ''' </summary>
        Default ReadOnly Property Item(ByVal identifier As String) As String

        ''' <summary>
        ''' The short form of the label.
        ''' </summary>
        ReadOnly Property LabelShort(ByVal identifier As String) As String

        ''' <summary>
        ''' The long form of the label.
        ''' </summary>
        ReadOnly Property LabelLong(ByVal identifier As String) As String

        ''' <summary>
        ''' The label used in matrix (table) views.
        ''' </summary>
        ReadOnly Property LabelMatrix(ByVal identifier As String) As String

        ''' <summary>
        ''' A description of what the identifier stands for.
        ''' </summary>
        ReadOnly Property Description(ByVal identifier As String) As String

        ''' <summary>
        ''' A LabelResource for the identifier that reads its texts from this manager.
        ''' </summary>
        ReadOnly Property LabelResource(ByVal identifier As String) As LabelResource

    End Interface
End Namespace
