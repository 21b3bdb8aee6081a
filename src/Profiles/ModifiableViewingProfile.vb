' Base for viewing profiles whose contents can be edited from within the assembly. Friend setters
' make the grid size writable again, and ChangeItemType exchanges one item triple for another.
' ChangeItemType validates its arguments, builds the new triple, and does nothing if it equals the
' old one. Otherwise it replaces the old triple at its index, or, when the new triple is already
' in the list, swaps the two positions. In either case the item count stays the same.
Imports System.Runtime.Serialization
Imports Obdedex.MeasurementFramework.Types

Namespace Obdedex.MeasurementFramework.Profiles
    <Serializable, DataContract([Namespace]:="http://ns.obdedex.de/MMF/", Name:="ModifiableViewingProfile")>
    Public MustInherit Class ModifiableViewingProfile
        Inherits ViewingProfile

        ''' <summary>
        ''' Shadows makes the getter public and keeps the setter internal to the assembly.
        ''' CustomProfile shadows these properties again to add validation and padding.
        ''' </summary>
        Public Shadows Property Rows() As Integer
            Get
                Return MyBase.Rows
            End Get

            Friend Set(ByVal value As Integer)
                MyBase.Rows = value
            End Set
        End Property

        Public Shadows Property Columns() As Integer
            Get
                Return MyBase.Columns
            End Get

            Friend Set(ByVal value As Integer)
                MyBase.Columns = value
            End Set
        End Property

        Public Sub New()
            MyBase.New()
        End Sub

        Public Sub New(data As ViewingProfileData)
            MyBase.New(data)
        End Sub

        Public Sub New(name As String)
            MyBase.New(name)
        End Sub

        ''' <summary>
        ''' Changes the item type of one measurement item in an viewing profile to another.
        ''' </summary>
        ''' <param name="oldIdentifierTriple">Unique identifier for the item to be changed.</param>
        ''' <param name="newItemType">New ItemType for the measurement item in the viewing profile.</param>
        Friend Sub ChangeItemType(oldIdentifierTriple As MeasurementItemIdentifierTriple,
                                  newItemType As ItemType,
                                  newSensorType As SensorType)
            ' Checked here because the old triple's device type is read before the shared
            ' validation runs.
            If oldIdentifierTriple Is Nothing Then
                Throw New ArgumentNullException(NameOf(oldIdentifierTriple))
            End If

            ' The device type is kept from the old triple, so only the item type and sensor type
            ' change.
            ChangeItemType(oldIdentifierTriple,
                           newItemType,
                           newSensorType,
                           oldIdentifierTriple.DeviceType)
        End Sub

        ''' <summary>
        ''' Changes the item type of one measurement item in an viewing profile to another.
        ''' </summary>
        ''' <param name="oldIdentifierTriple">Unique identifier for the item to be changed.</param>
        ''' <param name="newItemType">New <see cref="ItemType"/> for the measurement item in the viewing profile.</param>
        ''' <param name="newDeviceType">New <see cref="DeviceType"/> for the measurement item in the viewing profile.</param>
        Friend Sub ChangeItemType(oldIdentifierTriple As MeasurementItemIdentifierTriple,
                                  newItemType As ItemType,
                                  newSensorType As SensorType,
                                  newDeviceType As DeviceType)
            ' Validation runs before anything is built or changed, so a rejected call leaves the
            ' list untouched.
            ChangeItemTypeCheckParameters(oldIdentifierTriple,
                                          newItemType,
                                          newSensorType,
                                          newDeviceType)
            Dim newIdentifierTriple As New MeasurementItemIdentifierTriple(newItemType,
                                                                           newSensorType,
                                                                           newDeviceType)

            'Nothing to do, if identifiers are equal.
            If oldIdentifierTriple.Equals(newIdentifierTriple) Then Return

            'Replace old by new, or swap both if new is already contained in profile.
            ChangeDifferentItemType(oldIdentifierTriple,
                                    newIdentifierTriple)
        End Sub

        Private Sub ChangeItemTypeCheckParameters(oldIdentifierTriple As MeasurementItemIdentifierTriple,
                                                  newItemType As ItemType,
                                                  newSensorType As SensorType,
                                                  newDeviceType As DeviceType)
            If oldIdentifierTriple Is Nothing Then Throw New ArgumentNullException(NameOf(oldIdentifierTriple))
            If newItemType Is Nothing Then Throw New ArgumentNullException(NameOf(newItemType))
            If newSensorType Is Nothing Then Throw New ArgumentNullException(NameOf(newSensorType))
            If newDeviceType Is Nothing Then Throw New ArgumentNullException(NameOf(newDeviceType))

            ' The old triple must be present in the list, as matched by its Equals.
            If Not InternalItems.Contains(oldIdentifierTriple) Then Throw New ArgumentException("Key not found",
                                                                                         NameOf(oldIdentifierTriple))
        End Sub

        Private Sub ChangeDifferentItemType(oldIdentifierTriple As MeasurementItemIdentifierTriple,
                                            newIdentifierTriple As MeasurementItemIdentifierTriple)
            Dim oldIndex As Integer = InternalItems.IndexOf(oldIdentifierTriple)

            ' In the replace case the position is kept: for [A, B, C], changing B to D gives [A,
            ' D, C].
            If InternalItems.Contains(newIdentifierTriple) Then
                SwapItems(newIdentifierTriple,
                          oldIndex,
                          oldIdentifierTriple)
            Else
                'Replace element
                InternalItems.RemoveAt(oldIndex)
                InternalItems.Insert(oldIndex,
                                     newIdentifierTriple)
            End If
        End Sub

        Private Sub SwapItems(newTriple As MeasurementItemIdentifierTriple,
                              indexForNew As Integer,
                              oldTriple As MeasurementItemIdentifierTriple)
            Dim oldIndexOfNewTriple = InternalItems.IndexOf(newTriple)

            'Exchange items.
            If indexForNew < oldIndexOfNewTriple Then
                ' Example: in [A, B, C, D], changing B (index 1) to D (index 3). Removing index 3
                ' and then index 1 gives [A, C]. Inserting D at 1 gives [A, D, C], and inserting B
                ' at 3 gives [A, D, C, B]. The higher index is removed first and the lower index
                ' filled first, so both indices stay valid.
                InternalItems.RemoveAt(oldIndexOfNewTriple)
                InternalItems.RemoveAt(indexForNew)
                InternalItems.Insert(indexForNew, newTriple)
                InternalItems.Insert(oldIndexOfNewTriple, oldTriple)
            Else
                'Exchange items.
                InternalItems.RemoveAt(indexForNew)
                ' Mirror case: in [A, B, C, D], changing D (index 3) to B (index 1). Removing 3
                ' and then 1 gives [A, C]. Inserting D at 1 and then B at 3 gives [A, D, C, B].
                InternalItems.RemoveAt(oldIndexOfNewTriple)
                InternalItems.Insert(oldIndexOfNewTriple, oldTriple)
                InternalItems.Insert(indexForNew, newTriple)
            End If
        End Sub
    End Class
End Namespace
