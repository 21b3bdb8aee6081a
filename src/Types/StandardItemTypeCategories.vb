Imports System.Diagnostics.CodeAnalysis

Namespace Obdedex.MeasurementFramework.Types

    ''' <summary>
    ''' Fixed set of item categories. Each is built once and every read of a property returns that
    ''' same instance.
    ''' </summary>
    Public NotInheritable Class StandardItemTypeCategories

        ''' <summary>
        ''' Set only by InitResources; CreateCategories reads it while building every label, and
        ''' nothing else in this class uses it after that.
        ''' </summary>
        Private Shared _labelsResourceManager As LabelResourceManager

        ''' <summary>
        ''' Each backing field is written only in CreateCategories, so after the shared constructor
        ''' finishes it never changes. That is why the getters below return it directly, with no
        ''' null check or lazy creation.
        ''' </summary>
        Private Shared _wave As ItemTypeCategory
        Private Shared _flag As ItemTypeCategory
        Private Shared _hardware As ItemTypeCategory
        Private Shared _setting As ItemTypeCategory
        Private Shared _main As ItemTypeCategory
        Private Shared _emptyCategory As ItemTypeCategory
        Private Shared _user As ItemTypeCategory
        Private Shared _sensorInfo As ItemTypeCategory
        Private Shared _additional As ItemTypeCategory

        ''' <summary>
        ''' Reading any of these properties first runs the shared constructor if it has not run yet,
        ''' and that builds all nine categories at once.
        ''' </summary>
        Public Shared ReadOnly Property EmptyCategory As ItemTypeCategory
            Get
                Return _emptyCategory
            End Get
        End Property

        Public Shared ReadOnly Property Wave As ItemTypeCategory
            Get
                Return _wave
            End Get
        End Property

        Public Shared ReadOnly Property Flag As ItemTypeCategory
            Get
                Return _flag
            End Get
        End Property

        Public Shared ReadOnly Property Hardware As ItemTypeCategory
            Get
                Return _hardware
            End Get
        End Property

        Public Shared ReadOnly Property Setting As ItemTypeCategory
            Get
                Return _setting
            End Get
        End Property

        Public Shared ReadOnly Property Main As ItemTypeCategory
            Get
                Return _main
            End Get
        End Property

        Public Shared ReadOnly Property User As ItemTypeCategory
            Get
                Return _user
            End Get
        End Property

        Public Shared ReadOnly Property SensorInfo As ItemTypeCategory
            Get
                Return _sensorInfo
            End Get
        End Property

        Public Shared ReadOnly Property Additional As ItemTypeCategory
            Get
                Return _additional
            End Get
        End Property

        ''' <summary>
        ''' The explicit shared constructor builds all categories before any property can be read.
        ''' The order matters: CreateCategories reads _labelsResourceManager, so swapping the two
        ''' calls throws NullReferenceException.
        ''' </summary>
        Shared Sub New()
            InitResources()
            CreateCategories()
        End Sub

        Private Shared Sub InitResources()
            ' StandardItemTypes builds its own Labels manager with the same
            ' GetType(LabelResourceManager) argument, so both classes set up their label lookup
            ' the same way.
            _labelsResourceManager = New LabelResourceManager(GetType(LabelResourceManager))
        End Sub

        ''' <summary>
        ''' Every category is assigned here in one pass, so none stays Nothing once the type
        ''' initializer has finished.
        ''' </summary>
        Private Shared Sub CreateCategories()
            ' Each category pairs a literal Guid, identical on every run, with a label looked up
            ' by key. If a lookup throws here, the exception escapes the shared constructor. The
            ' type then fails with TypeInitializationException on every later access in the
            ' process.
            _emptyCategory = New ItemTypeCategory(New Guid("39747BF2-3A11-4630-88B3-D56367E5728A"), _labelsResourceManager.LabelResource("CategoryEmpty"))
            _wave = New ItemTypeCategory(New Guid("D8782822-6AE1-497A-8310-6EA889DE2405"), _labelsResourceManager.LabelResource("CategoryWave"))
            _flag = New ItemTypeCategory(New Guid("2EBA0484-D13F-46D2-A633-549DAC840DA3"), _labelsResourceManager.LabelResource("CategoryFlag"))
            _hardware = New ItemTypeCategory(New Guid("9F370EF9-E472-4469-995C-E4301953478E"), _labelsResourceManager.LabelResource("CategoryHardware"))
            _setting = New ItemTypeCategory(New Guid("B3B1F493-CECA-488E-8314-9B904BCC3C97"), _labelsResourceManager.LabelResource("CategorySetting"))
            ' StandardItemTypes passes Main and Flag into several of the item types it builds, so
            ' any change to their Guid or label is also seen through those item types.
            _main = New ItemTypeCategory(New Guid("7C131529-704B-4371-9BE4-CE6B14700B98"), _labelsResourceManager.LabelResource("CategoryMain"))
            _user = New ItemTypeCategory(New Guid("238BD7C2-487F-43FF-A7AB-4B1C92F8974F"), _labelsResourceManager.LabelResource("CategoryUser"))
            _sensorInfo = New ItemTypeCategory(New Guid("CE965D8B-1134-4296-B51D-216AEFA48BC5"), _labelsResourceManager.LabelResource("CategorySensorInfo"))
            _additional = New ItemTypeCategory(New Guid("4D8CAB58-8394-4B8F-876A-15A40370624F"), _labelsResourceManager.LabelResource("CategoryAdditional"))
        End Sub

        ''' <summary>
        ''' The attribute keeps this constructor, which always throws, out of coverage results.
        ''' </summary>
        <ExcludeFromCodeCoverage>
        Private Sub New()
            ' Throws so that no instance can be made, even through reflection.
            Throw New NotSupportedException()
        End Sub
    End Class
End Namespace
