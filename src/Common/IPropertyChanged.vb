Imports System.ComponentModel

Namespace Obdedex.MeasurementFramework.Common

    ''' <summary>
    ''' An object that raises PropertyChanged and lets a helper (such as <see cref="PropertySetter"/>)
    ''' raise it on its behalf.
    ''' </summary>
    Public Interface IPropertyChanged
        Inherits INotifyPropertyChanged

        ''' <summary>
        ''' Raises the PropertyChanged event with the given arguments.
        ''' </summary>
        ''' <param name="e">The arguments naming the changed property.</param>
        Sub OnPropertyChanged(e As PropertyChangedEventArgs)

    End Interface

End Namespace
