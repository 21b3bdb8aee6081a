' Builds new, filtered MeasurementItemCollections from an existing one. Items can be selected by
' identifier triple, by item, sensor, device or category type, or by the runtime type of an item's
' result. Each method checks its arguments, selects items, and passes them to AddOrSetRange on a
' fresh collection that it returns. The exclude variants are marked obsolete as errors, so any
' call to them fails to compile.
Imports System.Collections.ObjectModel
Imports Obdedex.MeasurementFramework.Profiles
Imports Obdedex.MeasurementFramework.Types

Namespace Obdedex.MeasurementFramework.Measurement

    Public NotInheritable Class MeasurementItemCollectionFilter

        ''' <summary>
        ''' Private constructor: the class offers only shared functions and cannot be instantiated.
        ''' </summary>
        Private Sub New()

        End Sub

        ''' <summary>
        ''' Keeps items whose identifier triple appears in the profile's items; the selection is
        ''' materialised with ToList before it is added.
        ''' </summary>
        Public Shared Function FilterInclude(items As MeasurementItemCollection, includes As ViewingProfile) As MeasurementItemCollection
            If items Is Nothing Then Throw New ArgumentNullException("items")
            If includes Is Nothing Then Throw New ArgumentNullException("includes")

            Dim result As New MeasurementItemCollection()
            result.AddOrSetRange((From item As MeasurementItem In items.Items Where includes.Items.Contains(item.IdentifierTriple)).ToList)
            Return result
        End Function

        ''' <summary>
        ''' Gathers items per included type through the collection's type lookup, in the order of
        ''' includes. An item that matches several types is passed to AddOrSetRange more than once,
        ''' and the outcome then depends on how that method treats an item already present.
        ''' </summary>
        Public Shared Function FilterInclude(items As MeasurementItemCollection, includes As Collection(Of AbstractType)) As MeasurementItemCollection
            If items Is Nothing Then Throw New ArgumentNullException("items")
            If includes Is Nothing Then Throw New ArgumentNullException("includes")

            Dim result As New MeasurementItemCollection()
            For Each type As AbstractType In includes
                result.AddOrSetRange(items.Item(type))
            Next

            Return result
        End Function

        ''' <summary>
        ''' Matches the exact runtime type of each Result against the list, so a subclass of a
        ''' listed type is not included; items without a Result are dropped.
        ''' </summary>
        Public Shared Function FilterInclude(items As MeasurementItemCollection, includes As Collection(Of Type)) As MeasurementItemCollection
            If items Is Nothing Then Throw New ArgumentNullException("items")
            If includes Is Nothing Then Throw New ArgumentNullException("includes")

            Dim result As New MeasurementItemCollection()
            result.AddOrSetRange((From item As MeasurementItem In items.Items Where item.Result IsNot Nothing AndAlso includes.Contains(item.Result.GetType)).ToList)
            Return result
        End Function

        ''' <summary>
        ''' Obsolete with the error flag set, so code calling this overload does not compile; it
        ''' keeps items whose triple is not in the profile.
        ''' </summary>
        <Obsolete("Seams to be not used? Implement ObservedMeasurementItemCollectionFilter instead.", True)>
        Public Shared Function FilterExclude(items As MeasurementItemCollection, excludes As ViewingProfile) As MeasurementItemCollection
            If items Is Nothing Then Throw New ArgumentNullException("items")
            If excludes Is Nothing Then Throw New ArgumentNullException("excludes")

            Dim result As New MeasurementItemCollection()
            result.AddOrSetRange((From item As MeasurementItem In items.Items Where Not excludes.Items.Contains(item.IdentifierTriple)).ToList)
            Return result
        End Function

        ''' <summary>
        ''' Calling this is also a compile error. Items with no Result are dropped here as well, not
        ''' kept, even though they match no excluded type.
        ''' </summary>
        <Obsolete("Seams to be not used? Implement ObservedMeasurementItemCollectionFilter instead.", True)>
        Public Shared Function FilterExclude(items As MeasurementItemCollection, excludes As Collection(Of Type)) As MeasurementItemCollection
            If items Is Nothing Then Throw New ArgumentNullException("items")
            If excludes Is Nothing Then Throw New ArgumentNullException("excludes")

            Dim result As New MeasurementItemCollection()
            result.AddOrSetRange((From item As MeasurementItem In items.Items Where item.Result IsNot Nothing AndAlso Not excludes.Contains(item.Result.GetType)).ToList)
            Return result
        End Function

        ''' <summary>
        ''' Calling this is also a compile error. An item is removed if its device type, item type,
        ''' sensor type or item type category is in the list.
        ''' </summary>
        <Obsolete("Seams to be not used? Implement ObservedMeasurementItemCollectionFilter instead.", True)>
        Public Shared Function FilterExclude(items As MeasurementItemCollection, excludes As Collection(Of AbstractType)) As MeasurementItemCollection
            If items Is Nothing Then Throw New ArgumentNullException("items")
            If excludes Is Nothing Then Throw New ArgumentNullException("excludes")

            Dim result As New MeasurementItemCollection()
            result.AddOrSetRange((From item As MeasurementItem In items.Items Where _
                                             (Not excludes.Contains(item.IdentifierTriple.DeviceType)) AndAlso _
                                             (Not excludes.Contains(item.IdentifierTriple.ItemType)) AndAlso _
                                             (Not excludes.Contains(item.IdentifierTriple.SensorType)) AndAlso _
                                             (Not excludes.Contains(item.IdentifierTriple.ItemType.Category))).ToList)
            Return result
        End Function


    End Class
End Namespace
