' Looks up a predefined viewing profile for a combination of measurement characteristic and sensor
' types. Subclasses supply the lookup table, a list of sensors to ignore, and two fallback
' profiles, and the constructor builds the table and the ignore list once. GetProfile first
' removes the ignored sensors. It then wraps the remaining sensors and the mode in a key whose
' equality ignores sensor order. It returns the mapped profile, or failing that the Mammo fallback
' or the general fallback.
Imports Obdedex.MeasurementFramework.Measurement
Imports Obdedex.MeasurementFramework.Types

Namespace Obdedex.MeasurementFramework.Profiles
    Public MustInherit Class MeasurementPropertiesToProfileMapper
        Private ReadOnly _profileMap As Dictionary(Of ModeSensorsTupel, ViewingProfile)
        Private ReadOnly _dontCareSensors As List(Of SensorType)

        Protected MustOverride ReadOnly Property FallbackProfile As ViewingProfile

        Protected MustOverride ReadOnly Property FallbackProfileMammo As ViewingProfile

        Protected MustOverride Function InitProfileMap() As Dictionary(Of ModeSensorsTupel, ViewingProfile)

        Protected MustOverride Function CreateDontCareSensors() As List(Of SensorType)

        Private ReadOnly _deviceType As DeviceType

        Protected ReadOnly Property DeviceType As DeviceType
            Get
                Return _deviceType
            End Get
        End Property

        Public Sub New(deviceType As DeviceType)
            _deviceType = deviceType

            ' These overridable members run from the base constructor, before any subclass
            ' constructor body. Implementations can therefore rely on DeviceType, but not on
            ' fields that a subclass sets in its own constructor.
            _profileMap = InitProfileMap()
            _dontCareSensors = CreateDontCareSensors()
        End Sub

        Public Function GetProfile(sensors As IEnumerable(Of SensorType),
                                   mode As MeasurementCharacteristic) As ViewingProfile
            Dim tupel As ModeSensorsTupel = BuildTuple(GetCleanedSensors(sensors, _dontCareSensors),
                                                       mode)
            Return GetProfile(tupel)
        End Function

        Private Shared Function GetCleanedSensors(sensors As IEnumerable(Of SensorType),
                                                  dontCareSensors As List(Of SensorType)) As List(Of SensorType)
            ' The input is copied, so the caller's sequence is left untouched. List.Remove deletes
            ' only the first match for each ignored sensor: with [A, A, B] and A ignored, the
            ' result is [A, B].
            Dim cleanedSensors As New List(Of SensorType)(sensors)

            For Each dontCareSensor As SensorType In dontCareSensors
                cleanedSensors.Remove(dontCareSensor)
            Next

            Return cleanedSensors
        End Function

        Private Shared Function BuildTuple(sensorList As List(Of SensorType),
                                           mode As MeasurementCharacteristic) As ModeSensorsTupel
            Return New ModeSensorsTupel With {.SensorList = sensorList,
                                              .SensorMode = mode}
        End Function

        Private Function GetProfile(input As ModeSensorsTupel) As ViewingProfile
            Dim result As ViewingProfile = Nothing

            ' TryGetValue relies on the key's Equals and GetHashCode. A miss, or a table entry
            ' whose value is Nothing, leaves result as Nothing.
            _profileMap.TryGetValue(input, result)

            If result Is Nothing Then
                ' Example: a Mammo mode with an unmapped sensor set gets FallbackProfileMammo, and
                ' any other mode gets FallbackProfile.
                If input.SensorMode = MeasurementCharacteristic.Mammo Then
                    result = FallbackProfileMammo
                Else
                    result = FallbackProfile
                End If
            End If

            Return result
        End Function

        ''' <summary>
        ''' A dictionary key pairing a characteristic with a sensor list. The list is held by
        ''' reference, so changing it after the key is stored changes the key's equality and hash.
        ''' </summary>
        Protected Class ModeSensorsTupel
            Implements IEquatable(Of ModeSensorsTupel)

            Public Sub New()

            End Sub

            Public Property SensorMode As MeasurementCharacteristic

            Public Property SensorList As List(Of SensorType)

            Public Overrides Function Equals(obj As Object) As Boolean
                Dim other As ModeSensorsTupel = TryCast(obj, ModeSensorsTupel)
                If other Is Nothing Then Return False

                Return EqualsTupel(other)
            End Function

            Private Overloads Function EqualsTupel(other As ModeSensorsTupel) As Boolean Implements IEquatable(Of ModeSensorsTupel).Equals
                Dim sameMode As Boolean = other.SensorMode = SensorMode
                ' Equal counts per sensor: {A, B} equals {B, A}, but {A, A, B} differs from {A, B, B}.
                If sameMode AndAlso other.SensorList.Count = SensorList.Count Then
                    For Each sensor As SensorType In other.SensorList
                        If SensorList.Where(Function(s) Object.Equals(s, sensor)).Count() <> other.SensorList.Where(Function(s) Object.Equals(s, sensor)).Count() Then Return False
                    Next

                    Return True
                End If

                Return False
            End Function

            Public Overrides Function ToString() As String
                Dim message = "Mode: " + SensorMode.ToString + " Sensors: "

                For Each sensor As SensorType In SensorList
                    message += sensor.LabelResource.LabelShort + " "
                Next

                Return message
            End Function

            Public Overrides Function GetHashCode() As Integer
                ' Comparing with Nothing tests for the default value of MeasurementCharacteristic,
                ' and a key with that mode hashes to 0. XOR ignores order, matching Equals: [A, B]
                ' and [B, A] hash alike. Pairs of equal sensors cancel out, so [A, A] hashes like
                ' the mode alone.
                If SensorMode = Nothing Then Return 0
                If SensorList Is Nothing Then Return 0

                Dim result As Integer = SensorMode.GetHashCode
                For Each sensor As SensorType In SensorList
                    result = result Xor sensor.GetHashCode
                Next

                Return result
            End Function
        End Class
    End Class
End Namespace
