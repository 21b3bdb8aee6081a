' A user-editable viewing profile whose grid size can be set publicly. When it is constructed or
' resized, the item list is padded with empty placeholder items up to Rows × Columns. Shadowing
' exposes the base's Friend setters and ChangeItemType overloads as public. The setters add
' validation, while ChangeItemType passes straight through. ResetItems replaces the whole list
' without padding.
Imports System.Runtime.Serialization
Imports Obdedex.MeasurementFramework.Types

Namespace Obdedex.MeasurementFramework.Profiles
    <Serializable, DataContract([Namespace]:="http://ns.obdedex.de/MMF/", Name:="CustomProfile")>
    Public Class CustomProfile
        Inherits ModifiableViewingProfile

        ''' <summary>
        ''' Constructor.
        ''' </summary>
        Public Sub New()
            ' The base's parameterless constructor runs implicitly here, and the profile is then
            ' padded like in the other constructors.
            Init()
        End Sub

        Public Sub New(data As ViewingProfileData)
            MyBase.New(data)
            Init()
        End Sub

        Public Sub New(name As String)
            MyBase.New(name)
            Init()
        End Sub

        Private Sub Init()
            ' Padding right after construction covers both a fresh profile with no items and
            ' loaded data whose item list is shorter than its grid.
            OnRowColumnCountChanged()
        End Sub

        Public Shadows Property Rows() As Integer
            Get
                Return MyBase.Rows
            End Get

            Set(ByVal value As Integer)
                ' Zero or negative counts throw before any state changes.
                If value < 1 Then Throw New ArgumentOutOfRangeException("value",
                                                                        value,
                                                                        My.Resources.Strings.CustomProfile_Columns_MustBeGreaterZero)

                ' Assigning the current value does nothing, so no padding runs.
                If Not value = MyBase.Rows Then
                    MyBase.Rows = value
                    OnRowColumnCountChanged()
                End If
            End Set
        End Property

        Public Shadows Property Columns() As Integer
            Get
                Return MyBase.Columns
            End Get

            Set(ByVal value As Integer)
                ' Same rule as Rows: values below 1 throw, and an unchanged value skips padding.
                If value < 1 Then Throw New ArgumentOutOfRangeException("value",
                                                                        value,
                                                                        My.Resources.Strings.CustomProfile_Columns_MustBeGreaterZero)

                If Not value = MyBase.Columns Then
                    MyBase.Columns = value
                    OnRowColumnCountChanged()
                End If
            End Set
        End Property

        ''' <summary>
        ''' Shadows makes the base's Friend overload public without changing its behaviour. The same
        ''' holds for the four-argument overload.
        ''' </summary>
        Public Shadows Sub ChangeItemType(oldIdentifierTriple As MeasurementItemIdentifierTriple,
                                          newItemType As ItemType,
                                          newSensorType As SensorType)
            MyBase.ChangeItemType(oldIdentifierTriple,
                                  newItemType,
                                  newSensorType)
        End Sub

        Public Shadows Sub ChangeItemType(oldIdentifierTriple As MeasurementItemIdentifierTriple,
                                          newItemType As ItemType,
                                          newSensorType As SensorType,
                                          newDeviceType As DeviceType)
            MyBase.ChangeItemType(oldIdentifierTriple,
                                  newItemType,
                                  newSensorType,
                                  newDeviceType)
        End Sub

        Protected Overridable Sub OnRowColumnCountChanged()
            ' Example: growing a 2×2 grid holding 4 items to 2×3 gives 6 − 4 = 2 new empty items.
            ' Shrinking gives a negative count, so nothing is added and the surplus items stay in
            ' the list.
            Dim absentItemCount = (Columns * Rows) - InternalItems.Count

            If absentItemCount > 0 Then
                AddEmptyItems(absentItemCount)
            End If
        End Sub

        Private Sub AddEmptyItems(absentItemCount As Integer)
            Dim toAdd As New List(Of MeasurementItemIdentifierTriple)

            For i = 1 To absentItemCount
                ' Placeholders are collected first and added with one AddRange call, rather than
                ' one Add per item.
                toAdd.Add(GetNewEmpty())
            Next

            InternalItems.AddRange(toAdd)
        End Sub

        Private Shared Function GetNewEmpty() As MeasurementItemIdentifierTriple
            ' Each placeholder gets its own new Guid, so no two empty item types share an
            ' identifier. Sensor and device use the shared standard empty types.
            Dim emptyItemType As New ItemType(Guid.NewGuid,
                                              StandardItemTypes.Empty.LabelResource,
                                              StandardItemTypeCategories.EmptyCategory)
            Return New MeasurementItemIdentifierTriple(emptyItemType,
                                                       StandardSensorTypes.EmptySensor,
                                                       StandardDeviceTypes.Empty)
        End Function

        Public Sub ResetItems(items As IEnumerable(Of MeasurementItemIdentifierTriple))
            ' Replaces every item at once. Unlike the row and column setters, it does not pad, so
            ' a list shorter than the grid stays short.
            InternalItems.ClearAndAdd(items)
        End Sub
    End Class
End Namespace
