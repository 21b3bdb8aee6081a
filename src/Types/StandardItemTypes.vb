Imports System.Diagnostics.CodeAnalysis

Namespace Obdedex.MeasurementFramework.Types
    ''' <summary>
    ''' Standard item types with fixed ids. Dose through Modality are created once and cached. The
    ''' remaining properties build a new instance on every read.
    ''' </summary>
    Public NotInheritable Class StandardItemTypes


        ''' <summary>
        ''' The attribute keeps this constructor, which always throws, out of coverage results; the
        ''' class is used only through its shared members.
        ''' </summary>
        <ExcludeFromCodeCoverage>
        Private Sub New()
            ' Throws so that no instance can be made, even through reflection.
            Throw New NotSupportedException()
        End Sub

        ''' <summary>
        ''' Stays Nothing until Dose is first read, then holds the one instance every later read
        ''' returns.
        ''' </summary>
        Private Shared _dose As ItemType

        ''' <summary>
        ''' Assigned by the type initializer before any getter runs, even though it is declared
        ''' after _dose.
        ''' </summary>
        Private Shared ReadOnly Labels As LabelResourceManager = New LabelResourceManager(GetType(LabelResourceManager))

        Public Shared ReadOnly Property Dose As ItemType
            Get
                ' Created on first read, then returned as the same instance from then on.
                If _dose Is Nothing Then
                    ' The label lookup runs only on this first read, not when the class loads. If
                    ' LabelResource throws, _dose stays Nothing, so the next read tries again.
                    _dose = New ItemType(New Guid("1FB4C063-1125-4B46-85BA-A0F8F4062C5A"), Labels.LabelResource("Dose"))
                End If

                Return _dose
            End Get
        End Property

        ''' <summary>
        ''' Same lazy pattern as Dose: Nothing until the first read of Generic.
        ''' </summary>
        Private Shared _generic As ItemType

        ''' <summary>
        ''' Like every cached type from Dose to Modality, Generic is built with the two-argument
        ''' constructor and so gets no category.
        ''' </summary>
        Public Shared ReadOnly Property Generic As ItemType
            Get
                If _generic Is Nothing Then
                    _generic = New ItemType(New Guid("1E8059F6-C6FA-45EF-B900-835DC660714A"), Labels.LabelResource("Generic"))
                End If
                Return _generic
            End Get
        End Property

        Private Shared _serialNumber As ItemType

        Public Shared ReadOnly Property SerialNumber As ItemType
            Get
                ' The field is assigned only after the constructor returns, so a throw during
                ' creation leaves it Nothing and the next read retries.
                If _serialNumber Is Nothing Then
                    _serialNumber = New ItemType(New Guid("6546F781-0E37-49EB-B96D-E07314AE8C72"), Labels.LabelResource("SerialNumber"))
                End If
                Return _serialNumber
            End Get
        End Property

        Private Shared _startTime As ItemType

        Public Shared ReadOnly Property StartTime As ItemType
            Get
                If _startTime Is Nothing Then
                    _startTime = New ItemType(New Guid("DAC37403-72A8-4F30-B98E-B53A46A77E8C"), Labels.LabelResource("StartTime"))
                End If

                Return _startTime
            End Get
        End Property

        Private Shared _errorMessage As ItemType

        Public Shared ReadOnly Property ErrorMessage As ItemType
            Get
                ' Each cached property has its own field, so reading one builds only that type and
                ' leaves the others Nothing.
                If _errorMessage Is Nothing Then
                    _errorMessage = New ItemType(New Guid("038826E4-8994-4D81-9026-571F551E5C23"), Labels.LabelResource("ErrorMessage"))
                End If

                Return _errorMessage
            End Get
        End Property

        Private Shared _timePoint As ItemType

        Public Shared ReadOnly Property TimePoint As ItemType
            Get
                If _timePoint Is Nothing Then
                    _timePoint = New ItemType(New Guid("52D47FDB-0967-4940-B888-E481E4EC668B"), Labels.LabelResource("TimePoint"))
                End If

                Return _timePoint
            End Get
        End Property

        Private Shared _stopTime As ItemType

        Public Shared ReadOnly Property StopTime As ItemType
            Get
                If _stopTime Is Nothing Then
                    _stopTime = New ItemType(New Guid("968BCE32-5BFE-4FC6-B923-16EF2AEC092B"), Labels.LabelResource("StopTime"))
                End If

                Return _stopTime
            End Get
        End Property

        Private Shared _duration As ItemType

        Public Shared ReadOnly Property Duration As ItemType
            Get
                ' The Guid literal is fixed, so the id is identical across runs even though the
                ' object is created anew in each process.
                If _duration Is Nothing Then
                    _duration = New ItemType(New Guid("F5A51859-3A39-4E4C-80C1-265F4A9867AC"), Labels.LabelResource("Duration"))
                End If

                Return _duration
            End Get
        End Property

        Private Shared _modality As ItemType

        Public Shared ReadOnly Property Modality As ItemType
            Get
                If _modality Is Nothing Then
                    _modality = New ItemType(New Guid("2F448B61-CF33-4966-AF5C-DFC7714CE14F"), Labels.LabelResource("Modality"))
                End If

                Return _modality
            End Get
        End Property

        ''' <summary>
        ''' A new instance on each read, carrying the Flag category. Two reads are never the same
        ''' reference.
        ''' </summary>
        Public Shared ReadOnly Property VirtualMeasurementFlag As ItemType
            Get
                ' On first use this read also triggers the shared constructor of
                ' StandardItemTypeCategories, which builds all its categories, not just Flag.
                Return New ItemType(New Guid("AD8359C1-3E12-484F-840C-EF081E988E86"), Labels.LabelResource("VirtualMeasurement"), StandardItemTypeCategories.Flag)
            End Get
        End Property

        ''' <summary>
        ''' A new ItemType is built on each read, so testing two reads with Is gives False. The
        ''' cached Dose through Modality give True.
        ''' </summary>
        Public Shared ReadOnly Property VirtualMeasurementExtractionStartTime As ItemType
            Get
                ' Like the end time, this is placed in the Main category rather than Flag.
                Return New ItemType(New Guid("1BDA8977-7143-425C-AA53-C5F6441DB373"), Labels.LabelResource("VirtualMeasurementStartTime"), StandardItemTypeCategories.Main)
            End Get
        End Property

        ''' <summary>
        ''' Pairs with the start-time type: both carry Main and differ only in Guid and label key.
        ''' </summary>
        Public Shared ReadOnly Property VirtualMeasurementExtractionEndTime As ItemType
            Get
                Return New ItemType(New Guid("8515B4BF-626D-445B-94D5-5E1DDEFB0C5C"), Labels.LabelResource("VirtualMeasurementEndTime"), StandardItemTypeCategories.Main)
            End Get
        End Property

        ''' <summary>
        ''' MeasurementId and MeasurementLink carry Flag, the same category as
        ''' VirtualMeasurementFlag.
        ''' </summary>
        Public Shared ReadOnly Property MeasurementId As ItemType
            Get
                Return New ItemType(New Guid("49CEECB2-1ADE-4271-AB38-17BC3C9FD297"), Labels.LabelResource("MeasurementId"), StandardItemTypeCategories.Flag)
            End Get
        End Property

        Public Shared ReadOnly Property MeasurementLink As ItemType
            Get
                Return New ItemType(New Guid("207EB296-E588-47C4-A197-F35A8BF55BF3"), Labels.LabelResource("MeasurementLink"), StandardItemTypeCategories.Flag)
            End Get
        End Property

        ''' <summary>
        ''' Carries Main, the same category as the two extraction time types.
        ''' </summary>
        Public Shared ReadOnly Property MeasurementHierarchicalIndex As ItemType
            Get
                Return New ItemType(New Guid("0BC4A2FC-AEB1-4EFC-A00F-0B4399CC7028"), Labels.LabelResource("MeasurementHierarchicalIndex"), StandardItemTypeCategories.Main)
            End Get
        End Property

        ''' <summary>
        ''' Despite its name, it is not cached: each read returns a new instance. It also does not
        ''' refer to StandardItemTypeCategories.EmptyCategory.
        ''' </summary>
        Public Shared ReadOnly Property Empty As ItemType
            Get
                ' Uses the two-argument constructor, so no category is passed here.
                Return New ItemType(New Guid("602A607C-3445-40EE-955F-809A90CFC311"), Labels.LabelResource("ItemTypeEmpty"))
            End Get
        End Property

        ''' <summary>
        ''' Also built fresh on each read with no category. Its label key matches the property name,
        ''' as do most keys here; the three virtual-measurement types and Empty are the exceptions.
        ''' </summary>
        Public Shared ReadOnly Property InternalAppendix As ItemType
            Get
                Return New ItemType(New Guid("8845FD87-28A8-402D-87C7-904BAD8DCF8B"), Labels.LabelResource("InternalAppendix"))
            End Get
        End Property
    End Class
End Namespace
