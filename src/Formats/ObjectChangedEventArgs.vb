Namespace Obdedex.MeasurementFramework.Formats

''' <summary>
''' A specialized version of <see cref="EventArgs"/> which allows returning the changed object.
''' </summary>
Public Class ObjectChangedEventArgs
    Inherits EventArgs

    ''' <summary>
    ''' Creates a new instance of the <see cref="ObjectChangedEventArgs"/> class.
    ''' </summary>
    ''' <param name="oldValue">The value the object had before being changed.</param>
    ''' <param name="newValue">The new value for the object or nothing if the value does not exist any more.</param>
    Public Sub New(oldValue As Object, newValue As Object)
        ' Both values are stored unchecked, so either may be Nothing. They can only be set here,
        ' because the properties are read-only.
        _oldValue = oldValue
        _newValue = newValue
    End Sub

    Private _oldValue As Object

    ''' <summary>
    ''' The value the object had before being changed.
    ''' </summary>
    Public ReadOnly Property OldValue As Object
        Get
            Return _oldValue
        End Get
    End Property

    Private _newValue As Object

    ''' <summary>
    ''' The new value for the object or nothing if the value does not exist any more.
    ''' </summary>
    Public ReadOnly Property NewValue As Object
        Get
            Return _newValue
        End Get
    End Property

End Class
End Namespace
