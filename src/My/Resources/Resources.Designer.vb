Namespace My.Resources
    
    '''<summary>
    '''  Eine stark typisierte Ressourcenklasse zum Suchen von lokalisierten Zeichenfolgen usw.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "17.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
    Friend Class Strings
        
        Private Shared resourceMan As Global.System.Resources.ResourceManager
        
        Private Shared resourceCulture As Global.System.Globalization.CultureInfo
        
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")>  _
        Friend Sub New()
            MyBase.New
        End Sub
        
        '''<summary>
        '''  Gibt die zwischengespeicherte ResourceManager-Instanz zurück, die von dieser Klasse verwendet wird.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("Obdedex.MeasurementFramework.Strings", GetType(Strings).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property
        
        '''<summary>
        '''  Überschreibt die CurrentUICulture-Eigenschaft des aktuellen Threads für alle
        '''  Ressourcenzuordnungen, die diese stark typisierte Ressourcenklasse verwenden.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Shared Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = value
            End Set
        End Property
        
        Friend Shared ReadOnly Property Ampere() As String
            Get
                Return ResourceManager.GetString("Ampere", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AtomUnit_ToUnitWithExponent_ExponentMustNotZero() As String
            Get
                Return ResourceManager.GetString("AtomUnit_ToUnitWithExponent_ExponentMustNotZero", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Candela() As String
            Get
                Return ResourceManager.GetString("Candela", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Celsius() As String
            Get
                Return ResourceManager.GetString("Celsius", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CustomProfile_Columns_MustBeGreaterZero() As String
            Get
                Return ResourceManager.GetString("CustomProfile_Columns_MustBeGreaterZero", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DescriptionDeviceInfo() As String
            Get
                Return ResourceManager.GetString("DescriptionDeviceInfo", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DescriptionSerialNumber() As String
            Get
                Return ResourceManager.GetString("DescriptionSerialNumber", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DeviceClassesDosimeterDescription() As String
            Get
                Return ResourceManager.GetString("DeviceClassesDosimeterDescription", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DeviceClassesRandomNumberGenDescription() As String
            Get
                Return ResourceManager.GetString("DeviceClassesRandomNumberGenDescription", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DeviceClassesTestDescription() As String
            Get
                Return ResourceManager.GetString("DeviceClassesTestDescription", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DeviceClassesThermometerDescription() As String
            Get
                Return ResourceManager.GetString("DeviceClassesThermometerDescription", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Empty() As String
            Get
                Return ResourceManager.GetString("Empty", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ExportHeaderIndex() As String
            Get
                Return ResourceManager.GetString("ExportHeaderIndex", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ExportHeaderTimestamp() As String
            Get
                Return ResourceManager.GetString("ExportHeaderTimestamp", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FixedLabelResourceManager_MissingResource() As String
            Get
                Return ResourceManager.GetString("FixedLabelResourceManager_MissingResource", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FormatWithUnit_DecimalDigits_MustNotLessThan0() As String
            Get
                Return ResourceManager.GetString("FormatWithUnit_DecimalDigits_MustNotLessThan0", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FormatWithUnit_DisplayPrecision_ValueMustNotLessThan1() As String
            Get
                Return ResourceManager.GetString("FormatWithUnit_DisplayPrecision_ValueMustNotLessThan1", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Gram() As String
            Get
                Return ResourceManager.GetString("Gram", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Gray() As String
            Get
                Return ResourceManager.GetString("Gray", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property GrayPerSecond() As String
            Get
                Return ResourceManager.GetString("GrayPerSecond", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Hertz() As String
            Get
                Return ResourceManager.GetString("Hertz", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ItemTypesDoseDescription() As String
            Get
                Return ResourceManager.GetString("ItemTypesDoseDescription", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ItemTypesStartTimeDescription() As String
            Get
                Return ResourceManager.GetString("ItemTypesStartTimeDescription", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Joule() As String
            Get
                Return ResourceManager.GetString("Joule", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property JournalSession_Title_MeasurementsLabel_Text() As String
            Get
                Return ResourceManager.GetString("JournalSession_Title_MeasurementsLabel_Text", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property JournalSession_Title_New() As String
            Get
                Return ResourceManager.GetString("JournalSession_Title_New", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Kelvin() As String
            Get
                Return ResourceManager.GetString("Kelvin", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Lux() As String
            Get
                Return ResourceManager.GetString("Lux", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property MeasurementDevice_Equals_WrongType() As String
            Get
                Return ResourceManager.GetString("MeasurementDevice_Equals_WrongType", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property MeasurementFileNameCollection_OnMeasurementStateChanged_FileDoesnotExist() As String
            Get
                Return ResourceManager.GetString("MeasurementFileNameCollection_OnMeasurementStateChanged_FileDoesnotExist", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property MeasurementFileNameCollection_OnMeasurementStateChanged_FilenameNotSet() As String
            Get
                Return ResourceManager.GetString("MeasurementFileNameCollection_OnMeasurementStateChanged_FilenameNotSet", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property MeasurementManipulator_GetOrCreateItem_TypeHasToBeInstantiatable() As String
            Get
                Return ResourceManager.GetString("MeasurementManipulator_GetOrCreateItem_TypeHasToBeInstantiatable", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Metre() As String
            Get
                Return ResourceManager.GetString("Metre", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Mole() As String
            Get
                Return ResourceManager.GetString("Mole", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Newton() As String
            Get
                Return ResourceManager.GetString("Newton", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property PulseEvaluator_HasToBeGreaterZero() As String
            Get
                Return ResourceManager.GetString("PulseEvaluator_HasToBeGreaterZero", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property RandomNumberGenerator() As String
            Get
                Return ResourceManager.GetString("RandomNumberGenerator", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Range_New_MinValueMustNotBiggerThanMax() As String
            Get
                Return ResourceManager.GetString("Range_New_MinValueMustNotBiggerThanMax", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Second() As String
            Get
                Return ResourceManager.GetString("Second", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Steradian() As String
            Get
                Return ResourceManager.GetString("Steradian", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property UnitConversionCollection_Check__EmptyNotAllowed() As String
            Get
                Return ResourceManager.GetString("UnitConversionCollection_Check__EmptyNotAllowed", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property UnitConversionCollection_Check_InnerUnitExponent() As String
            Get
                Return ResourceManager.GetString("UnitConversionCollection_Check_InnerUnitExponent", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property UnitConversionCollection_Check_InnerUnitsNotSet() As String
            Get
                Return ResourceManager.GetString("UnitConversionCollection_Check_InnerUnitsNotSet", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property UnitConversionCollection_Check_OnlyOneInnerUnit() As String
            Get
                Return ResourceManager.GetString("UnitConversionCollection_Check_OnlyOneInnerUnit", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ValueBase_CreateInstance_TypeHasDerivedFromValueBase() As String
            Get
                Return ResourceManager.GetString("ValueBase_CreateInstance_TypeHasDerivedFromValueBase", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ValueBase_Equals_ParameterHasToBeSameType() As String
            Get
                Return ResourceManager.GetString("ValueBase_Equals_ParameterHasToBeSameType", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ValueOfDoubleToStringConverter_RoundSignificantDigits_MustBeBetween1And14() As String
            Get
                Return ResourceManager.GetString("ValueOfDoubleToStringConverter_RoundSignificantDigits_MustBeBetween1And14", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ValueWithPrecision_Init_SignificantDigitsMustNotSmaller1() As String
            Get
                Return ResourceManager.GetString("ValueWithPrecision_Init_SignificantDigitsMustNotSmaller1", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ViewGroupData_ValueHastoBeNumeric() As String
            Get
                Return ResourceManager.GetString("ViewGroupData_ValueHastoBeNumeric", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ViewGroupData_ZoomCentered_ZoomFactorHasToBeGreater0() As String
            Get
                Return ResourceManager.GetString("ViewGroupData_ZoomCentered_ZoomFactorHasToBeGreater0", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property VirtualMeasurementCreator_CreateFromRoi_DurationNegative() As String
            Get
                Return ResourceManager.GetString("VirtualMeasurementCreator_CreateFromRoi_DurationNegative", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Volt() As String
            Get
                Return ResourceManager.GetString("Volt", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Watt() As String
            Get
                Return ResourceManager.GetString("Watt", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property WaveData_TheParameterHasToBeReal() As String
            Get
                Return ResourceManager.GetString("WaveData_TheParameterHasToBeReal", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property WaveGraphRenderer_RenderData_WrongDataType() As String
            Get
                Return ResourceManager.GetString("WaveGraphRenderer_RenderData_WrongDataType", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property WaveRenderDataLoop_Render_GreateOrEqualZero() As String
            Get
                Return ResourceManager.GetString("WaveRenderDataLoop_Render_GreateOrEqualZero", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property WaveRenderDataLoop_Render_StartIndexGreaterStopIndex() As String
            Get
                Return ResourceManager.GetString("WaveRenderDataLoop_Render_StartIndexGreaterStopIndex", resourceCulture)
            End Get
        End Property
    End Class
    
    '''<summary>
    '''  Eine stark typisierte Ressourcenklasse zum Suchen von lokalisierten Zeichenfolgen usw.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "17.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
    Friend Class Labels
        
        Private Shared resourceMan As Global.System.Resources.ResourceManager
        
        Private Shared resourceCulture As Global.System.Globalization.CultureInfo
        
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")>  _
        Friend Sub New()
            MyBase.New
        End Sub
        
        '''<summary>
        '''  Gibt die zwischengespeicherte ResourceManager-Instanz zurück, die von dieser Klasse verwendet wird.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("Obdedex.MeasurementFramework.Labels", GetType(Labels).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property
        
        '''<summary>
        '''  Überschreibt die CurrentUICulture-Eigenschaft des aktuellen Threads für alle
        '''  Ressourcenzuordnungen, die diese stark typisierte Ressourcenklasse verwenden.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Shared Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = value
            End Set
        End Property
        
        Friend Shared ReadOnly Property CategoryAdditional() As String
            Get
                Return ResourceManager.GetString("CategoryAdditional", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CategoryEmpty() As String
            Get
                Return ResourceManager.GetString("CategoryEmpty", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CategoryFlag() As String
            Get
                Return ResourceManager.GetString("CategoryFlag", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CategoryHardware() As String
            Get
                Return ResourceManager.GetString("CategoryHardware", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CategoryMain() As String
            Get
                Return ResourceManager.GetString("CategoryMain", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CategorySensorInfo() As String
            Get
                Return ResourceManager.GetString("CategorySensorInfo", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CategorySetting() As String
            Get
                Return ResourceManager.GetString("CategorySetting", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CategoryUser() As String
            Get
                Return ResourceManager.GetString("CategoryUser", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CategoryWave() As String
            Get
                Return ResourceManager.GetString("CategoryWave", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DeserializedDevice() As String
            Get
                Return ResourceManager.GetString("DeserializedDevice", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DeviceEmpty() As String
            Get
                Return ResourceManager.GetString("DeviceEmpty", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DeviceTypeEmpty() As String
            Get
                Return ResourceManager.GetString("DeviceTypeEmpty", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Dose() As String
            Get
                Return ResourceManager.GetString("Dose", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Dosimeter() As String
            Get
                Return ResourceManager.GetString("Dosimeter", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Duration() As String
            Get
                Return ResourceManager.GetString("Duration", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property EmptySensor() As String
            Get
                Return ResourceManager.GetString("EmptySensor", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ErrorMessage() As String
            Get
                Return ResourceManager.GetString("ErrorMessage", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Generic() As String
            Get
                Return ResourceManager.GetString("Generic", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property InternalAppendix() As String
            Get
                Return ResourceManager.GetString("InternalAppendix", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ItemEmpty() As String
            Get
                Return ResourceManager.GetString("ItemEmpty", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ItemTypeEmpty() As String
            Get
                Return ResourceManager.GetString("ItemTypeEmpty", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property MeasurementHierarchicalIndex() As String
            Get
                Return ResourceManager.GetString("MeasurementHierarchicalIndex", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property MeasurementId() As String
            Get
                Return ResourceManager.GetString("MeasurementId", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property MeasurementLink() As String
            Get
                Return ResourceManager.GetString("MeasurementLink", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Modality() As String
            Get
                Return ResourceManager.GetString("Modality", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property SensorEmpty() As String
            Get
                Return ResourceManager.GetString("SensorEmpty", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StartTime() As String
            Get
                Return ResourceManager.GetString("StartTime", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StopTime() As String
            Get
                Return ResourceManager.GetString("StopTime", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Thermometer() As String
            Get
                Return ResourceManager.GetString("Thermometer", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property TimePoint() As String
            Get
                Return ResourceManager.GetString("TimePoint", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property TimePointWave() As String
            Get
                Return ResourceManager.GetString("TimePointWave", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property VirtualMeasurement() As String
            Get
                Return ResourceManager.GetString("VirtualMeasurement", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property VirtualMeasurementEndTime() As String
            Get
                Return ResourceManager.GetString("VirtualMeasurementEndTime", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property VirtualMeasurementStartTime() As String
            Get
                Return ResourceManager.GetString("VirtualMeasurementStartTime", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
