Imports Obdedex.MeasurementFramework.Types
Imports Obdedex.MeasurementFramework.Values

Namespace Obdedex.MeasurementFramework.Measurement
''' <summary>
''' Manipulator for SingleMeasurements.
''' </summary>
Public NotInheritable Class MeasurementManipulator
    Implements IMeasurementManipulation

    ''' <summary>
    ''' The wrapped measurement. It is set once in the constructor and never Nothing, and every
    ''' member of this class works on it or on its MeasurementItemCollection.
    ''' </summary>
    Private ReadOnly _measurement As SingleMeasurement


#Region "Constructor"

    ''' <summary>
    ''' Initializes a new instance of the <see cref="MeasurementManipulator" /> type for the passed 
    ''' <paramref name="measurement"/>.
    ''' </summary>
    ''' <param name="measurement">Measurement, which should be manipulated.</param>
    Public Sub New(ByVal measurement As SingleMeasurement)

        ' Checked here so that no later member has to check _measurement.
        If measurement Is Nothing Then
            Throw New ArgumentNullException("measurement")
        End If

        _measurement = measurement
    End Sub

#End Region

#Region "SetOrAddMeasurementItem"

    ''' <summary>
    ''' Sets or adds a <see cref="MeasurementItem"/>, constructed by its triple of <paramref name="itemType"/>, <paramref name="sensorType"/>
    ''' and <paramref name="deviceType"/>.
    ''' </summary>
    ''' <param name="itemType">Denotes the concept of what is measured, e.g. Temperature</param>
    ''' <param name="sensorType">Denotes the hardware item, that is used, e.g. DS1877</param>
    ''' <param name="deviceType">Denotes the subtype of a <paramref name="itemType"/>, e.g.BR88; BladePressure</param>
    ''' <param name="value">Value of the MeasurmentItem, e.g. a value in the unit of °C.</param>
    Public Sub SetOrAddMeasurementItem(ByVal itemType As ItemType, ByVal sensorType As SensorType, ByVal deviceType As DeviceType, ByVal value As ValueBase) _
        Implements IMeasurementManipulation.SetOrAddMeasurementItem

        ' SingleMeasurement throws ArgumentNullException if itemType, sensorType, deviceType or
        ' value is Nothing. It always builds a new item instance for the triple rather than
        ' updating an existing item object.
        _measurement.SetOrAddMeasurementItem(itemType, sensorType, deviceType, value)
    End Sub

    ''' <summary>
    ''' Sets or adds the passed <paramref name="measurementItem"/> into the <see cref="T:MeasurementItemCollection"/> of the MeasurementTool.
    ''' </summary>
    ''' <param name="measurementItem">MeasurementItem, which should be added or its result value should be replaced.</param>
    Public Sub SetOrAddMeasurementItem(ByVal measurementItem As MeasurementItem) _
        Implements IMeasurementManipulation.SetOrAddMeasurementItem

        ' A Nothing item throws ArgumentNullException in SingleMeasurement.
        _measurement.SetOrAddMeasurementItem(measurementItem)
    End Sub

#End Region

#Region "SetState"

    ''' <summary>
    ''' MeasurementStateChanged is raised only when the state differs from the current one. It is
    ''' raised through BeginInvoke, so handlers may run on another thread after this call has
    ''' returned.
    ''' </summary>
    Public Sub SetState(ByVal state As MeasurementState) _
        Implements IMeasurementManipulation.SetState

        _measurement.SetState(state)
    End Sub

#End Region

#Region "SetHealth"

    ''' <summary>
    ''' Same rule as SetState: no event for an unchanged health, and handlers run asynchronously.
    ''' </summary>
    Public Sub SetHealth(ByVal health As MeasurementHealth) _
        Implements IMeasurementManipulation.SetHealth

        _measurement.SetHealth(health)
    End Sub

#End Region

#Region "GetOrCreate"

    ''' <summary>
    ''' Returns the item with the passed <paramref name="identifier"/> or creates a new one within the <see cref="T:MeasurementItemCollection"/>.
    ''' </summary>
    ''' <param name="identifier">Identifier of desired MeasurementItem</param>
    ''' <param name="valueType">Type of the <see cref="ValueBase"/> which is used to create the requested <see cref="MeasurementItem"/></param>
    ''' <param name="unit">The unit of the <see cref="ValueBase"/> which is used to create the requested <see cref="MeasurementItem"/></param>
    ''' <param name="significantDigits">
    ''' Number of maximum significant digits for creating values of the type <c>ValueOfFloat</c> and <c>ValueOfDouble</c>
    ''' </param>
    ''' <remarks>
    ''' If no item can be find with the given <paramref name="identifier"/>, a new <see cref="MeasurementItem"/> is created
    ''' with a value of the given <paramref name="valueType"/>. E.g., if the method is called with the <paramref name="valueType"/>
    ''' <c>ValueOfBoolean</c>, a new <see cref="MeasurementItem"/> containing a value of the type <c>ValueOfBoolean</c> will be
    ''' created and added to the <see cref="MeasurementItemCollection"/>.
    ''' </remarks>
    ''' <seealso cref="MeasurementItemIdentifier"/>
    ''' <exception cref="ArgumentException">
    ''' Thrown if the value type isn't derived from <see cref="ValueBase"/> or if the type is abstract
    ''' </exception>
    Public Function GetOrCreateItemWithValueType(ByVal identifier As MeasurementItemIdentifierTriple, ByVal valueType As Type, ByVal significantDigits As Integer,
                                                 ByVal unit As Units.AtomUnit) As MeasurementItem

        ' Only unit is checked. significantDigits is passed on without any range check.
        If unit Is Nothing Then
            Throw New ArgumentNullException("unit")
        End If

        ' ValueBase.CreateInstance receives these positionally, significant digits first and unit
        ' second, so the order must match what the value type accepts.
        Dim constructorParameters As Object() = {significantDigits, unit}

        ' These parameters are used only when a new value is built. If the item exists and its
        ' Result already has exactly valueType, that value is kept, and this unit and these
        ' significant digits are not applied.
        Return GetOrCreateItem(identifier, valueType, constructorParameters)
    End Function

    ''' <summary>
    ''' Returns the item with the given triple (<paramref name="itemType"/>, <paramref name="sensor"/> and <paramref name="deviceType"/>) or creates
    ''' a new one within the <see cref="T:MeasurementItemCollection"/>.
    ''' </summary>
    ''' <param name="itemType">Type of the <see cref="MeasurementItem"/> which should be returned or created</param>
    ''' <param name="sensor">Sensor of the <see cref="MeasurementItem"/> which should be returned or created</param>
    ''' <param name="deviceType">DeviceType of the <see cref="MeasurementItem"/> which should be returned or created</param>
    ''' <param name="valueType">
    ''' Type of the <see cref="ValueBase"/> which is used to create the requested <see cref="MeasurementItem"/>
    ''' if it doesn't exist.
    ''' </param>
    ''' <param name="unit">
    ''' Unit of the <see cref="ValueBase"/> which is used to create the requested <see cref="MeasurementItem"/> if
    ''' it doesn't exist.</param>
    ''' <param name="significantDigits">
    ''' Number of maximum significant digits for creating values of the type <c>ValueOfFloat</c> and <c>ValueOfDouble</c>
    ''' </param>
    ''' <remarks>
    ''' If no item can be find with the identifier triple (<paramref name="itemType"/>, <paramref name="sensor"/> and <paramref name="deviceType"/>),
    ''' a new <see cref="MeasurementItem"/> is created with a value of the given <paramref name="valueType"/>. E.g., if the method is called with the <paramref name="valueType"/>
    ''' <c>ValueOfBoolean</c>, a new <see cref="MeasurementItem"/> containing a value of the type <c>ValueOfBoolean</c> will be
    ''' created and added to the <see cref="MeasurementItemCollection"/>.
    ''' </remarks>
    ''' <seealso cref="MeasurementItemIdentifier"/>
    ''' <exception cref="ArgumentException">
    ''' Thrown if the value type isn't derived from <see cref="ValueBase"/> or if the type is abstract
    ''' </exception>
    Public Function GetOrCreateItemWithValueType(ByVal itemType As ItemType, ByVal sensor As SensorType, ByVal deviceType As DeviceType, ByVal valueType As Type,
                                                 ByVal significantDigits As Integer, ByVal unit As Units.AtomUnit) As MeasurementItem

        If unit Is Nothing Then
            Throw New ArgumentNullException("unit")
        End If

        ' The triple is built before any check, so null parts are left to the triple constructor
        ' and to GetOrCreateItem.
        Dim tripleOfIdentifier As New MeasurementItemIdentifierTriple(itemType, sensor, deviceType)
        Dim constructorParameters As Object() = {significantDigits, unit}

        ' Same rule as the identifier overload: an existing value of the same type keeps its own
        ' unit and digits.
        Return GetOrCreateItem(tripleOfIdentifier, valueType, constructorParameters)
    End Function

    ''' <summary>
    ''' Returns the item with the given triple  (<paramref name="itemType"/>, <paramref name="sensor"/> and
    ''' <paramref name="deviceType"/>) or creates a new one within the <see cref="T:MeasurementItemCollection"/>.
    ''' </summary>
    ''' <param name="itemType">Type of the <see cref="MeasurementItem"/> which should be returned or created</param>
    ''' <param name="sensor">Sensor of the <see cref="MeasurementItem"/> which should be returned or created</param>
    ''' <param name="deviceType">DeviceType of the <see cref="MeasurementItem"/> which should be returned or created</param>
    ''' <param name="valueType">
    ''' Type of the <see cref="ValueBase"/> which is used to create the requested <see cref="MeasurementItem"/>
    ''' if it doesn't exist.
    ''' </param>
    ''' <remarks>
    ''' If no item can be find with the identifier triple (<paramref name="itemType"/>, <paramref name="sensor"/> and <paramref name="deviceType"/>),
    ''' a new <see cref="MeasurementItem"/> is created with a value of the given <paramref name="valueType"/>. E.g., if the method is called with the <paramref name="valueType"/>
    ''' <c>ValueOfBoolean</c>, a new <see cref="MeasurementItem"/> containing a value of the type <c>ValueOfBoolean</c> will be
    ''' created and added to the <see cref="MeasurementItemCollection"/>.
    ''' </remarks>
    ''' <seealso cref="MeasurementItemIdentifier"/>
    ''' <exception cref="ArgumentException">
    ''' Thrown if the value type isn't derived from <see cref="ValueBase"/> or if the type is abstract
    ''' </exception>
    Public Function GetOrCreateItemWithValueType(ByVal itemType As ItemType, ByVal sensor As SensorType, ByVal deviceType As DeviceType, ByVal valueType As Type) As MeasurementItem

        ' No constructor parameters are given, so a new value is created from an empty parameter
        ' array.
        Dim identifier As New MeasurementItemIdentifierTriple(itemType, sensor, deviceType)

        Return GetOrCreateItem(identifier, valueType)
    End Function

    ''' <summary>
    ''' Returns the item with the passed <paramref name="identifier"/> or creates a new one within the <see cref="T:MeasurementItemCollection"/>.
    ''' </summary>
    ''' <param name="identifier">Identifier of desired MeasurementItem</param>
    ''' <param name="valueType">
    ''' Type of the <see cref="ValueBase"/> which is used to create the requested <see cref="MeasurementItem"/>
    ''' if it doesn't exist.
    ''' </param>
    ''' <exception cref="ArgumentException">
    ''' Thrown if the value type isn't derived from <see cref="ValueBase"/> or if the type is abstract
    ''' </exception>
    Public Function GetOrCreateItemWithValueType(ByVal identifier As MeasurementItemIdentifierTriple, ByVal valueType As Type) As MeasurementItem

        ' Null and type checks on identifier and valueType happen in GetOrCreateItem.
        Return GetOrCreateItem(identifier, valueType)
    End Function

    ''' <summary>
    ''' Returns the <paramref name="measurementItem"/> with the given identifier triple or creates a new one within the
    ''' <see cref="T:MeasurementItemCollection"/>.
    ''' </summary>
    ''' <param name="measurementItem">Item which should be returned or created</param>
    ''' <param name="valueType">
    ''' Type of the <see cref="ValueBase"/> which is used to create the requested <see cref="MeasurementItem"/>
    ''' if it doesn't exist.
    ''' </param>
    ''' <remarks>
    ''' If no item can be find with the identifier triple (<paramref name="measurementItem.IdentifierTriple"/>, then
    ''' a new <see cref="MeasurementItem"/> is created with a value of the given <paramref name="valueType"/>. E.g.,
    ''' if the method is called with the <paramref name="valueType"/>
    ''' <c>ValueOfBoolean</c>, a new <see cref="MeasurementItem"/> containing a value of the type <c>ValueOfBoolean</c>
    ''' will be created and added to the <see cref="MeasurementItemCollection"/>.
    ''' </remarks>
    ''' <seealso cref="MeasurementItemIdentifier"/>
    ''' <exception cref="ArgumentException">
    ''' Thrown if the value type isn't derived from <see cref="ValueBase"/> or if <paramref name="measurementItem"/> is null.
    ''' </exception>
    Public Function GetOrCreateItemWithValueType(ByVal measurementItem As MeasurementItem, ByVal valueType As Type) As MeasurementItem

        If measurementItem Is Nothing Then
            Throw New ArgumentNullException("measurementItem")
        End If
        If valueType Is Nothing Then
            Throw New ArgumentNullException("valueType")
        End If

        ' Only the IdentifierTriple of measurementItem is used. The passed instance is not added,
        ' and its Result is ignored. The returned item is the stored or newly created one.
        Return GetOrCreateItemWithValueType(measurementItem.IdentifierTriple, valueType)
    End Function

    ''' <summary>
    ''' Returns the item with the given triple (<paramref name="itemType"/>, <paramref name="sensorType"/> and <paramref name="deviceType"/>)
    ''' or creates a new one within the <see cref="T:MeasurementItemCollection"/>.
    ''' </summary>
    ''' <param name="itemType">Type of the <see cref="MeasurementItem"/> which should be returned or created</param>
    ''' <param name="sensorType">Sensor of the <see cref="MeasurementItem"/> which should be returned or created</param>
    ''' <param name="deviceType">DeviceType of the <see cref="MeasurementItem"/> which should be returned or created</param>
    ''' <param name="value">Value of that item if new item(s) will be created.</param>
    ''' <remarks>
    ''' If no item can be found with the identifier triple (<paramref name="itemType"/>, <paramref name="sensorType"/> and <paramref name="deviceType"/>),
    ''' a new <see cref="MeasurementItem"/> is created value <paramref name="value"/>.
    ''' </remarks>
    Public Function GetOrCreateItemWithValue(itemType as ItemType, sensorType as SensorType, deviceType as DeviceType, value as ValueBase) As MeasurementItem
        ' Unlike GetOrCreateItemWithValueType, there is no check of the value's type. Any existing
        ' Result is overwritten with value, whatever its type.
        If itemType is Nothing Then Throw New ArgumentNullException("itemType")
        If sensorType is Nothing Then Throw New ArgumentNullException("sensorType")
        If value is Nothing Then Throw New ArgumentNullException("value")
        If deviceType is Nothing Then Throw New ArgumentNullException("deviceType")

        Dim identifier As New MeasurementItemIdentifierTriple(itemType, sensorType, deviceType)

        Dim measurementItem As MeasurementItem
        If _measurement.MeasurementItemCollection.Contains(identifier) Then
            measurementItem = _measurement.MeasurementItemCollection(identifier)
        Else
            ' The new item is added to the collection by CreateItem before its Result is assigned
            ' below.
            measurementItem = CreateItem(identifier.ItemType, identifier.SensorType, deviceType)
        End If
        measurementItem.Result = value

        Return measurementItem
    End function

#End Region

#Region "RemoveItem"

    ''' <summary>
    ''' Removes the <see cref="MeasurementItem"/> with given triple like <paramref name="itemType"/>, <paramref name="sensorType"/>
    ''' and <paramref name="deviceType"/> from the <see cref="T:MeasurementItemCollection"/> of a <see cref="SingleMeasurement"/>.
    ''' </summary>
    ''' <param name="itemType">Type of the <see cref="MeasurementItem"/> which should be removed</param>
    ''' <param name="sensorType">Sensor of the <see cref="MeasurementItem"/> which should be removed</param>
    ''' <param name="deviceType">DeviceType of the <see cref="MeasurementItem"/> which should be removed</param>
    ''' <remarks>
    ''' If no item exists with the given triple the method won't do anything.
    ''' </remarks>
    Public Sub RemoveItem(ByVal itemType As ItemType, ByVal sensorType As SensorType, ByVal deviceType As DeviceType)

        ' The triple is built without null checks. If no item with that triple exists, nothing
        ' happens.
        Dim tripleIdentifier As New MeasurementItemIdentifierTriple(itemType, sensorType, deviceType)

        If _measurement.MeasurementItemCollection.Contains(tripleIdentifier) Then
            ' The stored instance is fetched by triple and removed as that instance.
            Dim measurementItem As MeasurementItem = _measurement.MeasurementItemCollection(tripleIdentifier)
            _measurement.MeasurementItemCollection.Remove(measurementItem)
        End If
    End Sub

#End Region

#Region "PrivateMethodsGetOrCreateMeasurementItem"

    ''' <summary>
    ''' Builds an item with no Result and does not add it anywhere.
    ''' </summary>
    Private Shared Function BuildMeasurementItem(ByVal itemType As ItemType, ByVal sensor As SensorType, ByVal deviceType As DeviceType) As MeasurementItem
        Return New MeasurementItem(New MeasurementItemIdentifierTriple(itemType, sensor, deviceType))
    End Function

    ''' <summary>
    ''' Adds the item through SetOrAddMeasurementItem. Callers reach this only after Contains
    ''' returned False for the triple.
    ''' </summary>
    Private Function CreateItem(ByVal itemType As ItemType, ByVal sensor As SensorType, ByVal deviceType As DeviceType) As MeasurementItem

        Dim measurementItem As MeasurementItem = BuildMeasurementItem(itemType, sensor, deviceType)

        SetOrAddMeasurementItem(measurementItem)

        Return measurementItem
    End Function

    Private Shared Function CreateValue(ByVal valueType As Type, ByVal ParamArray constructorParameters As Object()) As ValueBase
        Return ValueBase.CreateInstance(valueType, constructorParameters)
    End Function

#End Region

#Region "PrivateMethods"

    ''' <summary>
    ''' Always returns the passed item instance. Only its Result may change, and when it does, the
    ''' previous value is lost.
    ''' </summary>
    Private Shared Function CheckAndReplaceIfValueType(ByVal valueType As Type, ByVal item As MeasurementItem, ByVal ParamArray constructorParameters As Object()) As MeasurementItem

        Dim result As ValueBase = item.Result

        Dim actualType As Type = If(result Is Nothing, Nothing, result.GetType())

        ' This is an exact type comparison, so a subclass of valueType counts as different. For
        ' example, a Result of ValueOfFloat with valueType ValueOfDouble gets a new ValueOfDouble
        ' built from constructorParameters.
        If result Is Nothing OrElse Not actualType Is valueType Then
            item.Result = CreateValue(valueType, constructorParameters)
        End If

        Return item
    End Function

#End Region

#Region "Private Methods GetOrCreate"

    ''' <summary>
    ''' All valueType checks run before the lookup, so an invalid type throws even when the item
    ''' already exists.
    ''' </summary>
    Private Function GetOrCreateItem(ByVal identifier As MeasurementItemIdentifierTriple, ByVal valueType As Type, ByVal ParamArray constructorParameters As Object()) As MeasurementItem

        If identifier Is Nothing Then
            Throw New ArgumentNullException("identifier")
        End If
        If valueType Is Nothing Then
            Throw New ArgumentNullException("valueType")
        End If
        ' IsSubclassOf is False for ValueBase itself, so passing GetType(ValueBase) fails here
        ' rather than at the abstract check.
        If Not valueType.IsSubclassOf(GetType(ValueBase)) Then
            Throw New ArgumentException(My.Resources.Strings.ValueBase_CreateInstance_TypeHasDerivedFromValueBase, "valueType")
        End If
        If valueType.IsAbstract Then
            Throw New ArgumentException(My.Resources.Strings.MeasurementManipulator_GetOrCreateItem_TypeHasToBeInstantiatable, "valueType")
        End If

        Dim measurementItem As MeasurementItem

        ' If the item exists, the same instance is returned and its value is replaced only on a
        ' type mismatch.
        If (_measurement.MeasurementItemCollection IsNot Nothing AndAlso _measurement.MeasurementItemCollection.Contains(identifier)) Then
            measurementItem = _measurement.MeasurementItemCollection(identifier)
            measurementItem = CheckAndReplaceIfValueType(valueType, measurementItem, constructorParameters)
        Else
            ' If the item is new, it is added first and then given a freshly created value of
            ' valueType.
            measurementItem = CreateItem(identifier.ItemType, identifier.SensorType, identifier.DeviceType)
            measurementItem.Result = CreateValue(valueType, constructorParameters)
        End If

        Return measurementItem
    End Function

#End Region
End Class
End Namespace
