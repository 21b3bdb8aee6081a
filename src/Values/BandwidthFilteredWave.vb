Imports System.ComponentModel
Imports System.Globalization
Imports System.Runtime.CompilerServices
Imports System.Runtime.Serialization
Imports Obdedex.MeasurementFramework.Values

Namespace Obdedex.MeasurementFramework.Values
    ''' <summary>
    ''' Class used for bandwidth filtered Wave
    ''' </summary>
    <DataContract(Name:="BandwidthFilteredWave", Namespace:="http://ns.vendor.example/MMF/")>
    Public Class BandwidthFilteredWave
        Inherits AlteredWaveData

        ''' <summary>
        ''' Gets the bandwidth the original wave data was filtered with
        ''' </summary>
        ''' <value>The bandwidth in Hertz (Hz).</value>
        ''' <returns>Returns the Bandwidth.</returns>
        Public ReadOnly Property BandWidth() As Int32
            Get
                Return Me._bandWidth
            End Get
        End Property

        ''' <summary>
        ''' The bandwidth is serialized and stays 0 until SetValues is called.
        ''' </summary>
        <DataMember(Name:="BandWidth")>
        Private _bandWidth As Int32

        ''' <summary>
        ''' Plain old MVVM compliant, the curried filter takes one WaveData and filters it.
        '''     Neither the type and parameters(optional) of the filter, nor the resulting type is specified anywhere.
        '''     For now depending on Butterworth implementation, there is only one parameter provided and described outside
        '''     this class.
        '''     Read this class as an Eventing point for notifying other areas about changes.
        ''' </summary>
        ''' <param name="filter">Action to be invoked/executed on this instance</param>
        Public Sub FilterWave(filter As Action(Of BandwidthFilteredWave))
            ' The filter runs synchronously on this instance and must not be Nothing. It is
            ' expected to store its result through SetValues.
            filter.Invoke(Me)
        End Sub

        ''' <summary>
        ''' Constructor for the BandwidthFilteredWave. Calls the base Constructor from AlteredWaveData Class.
        ''' </summary>
        ''' <param name="originalWaveData">WaveData instance which will be filtered by other classes</param>
        Public Sub New(originalWaveData As WaveData)
            ' The wave stays empty and the bandwidth 0 until SetValues is called.
            MyBase.New(originalWaveData)
        End Sub

        ''' <summary>
        ''' Returns a Description of the BandwidthFilteredWave. The bandwidth string
        '''     depends on the used current culture.
        ''' </summary>
        ''' <value>The description.</value>
        ''' <returns>Returns the Description of the BandwidthFilteredWave.</returns>
        <IgnoreDataMember>
        Public Overrides ReadOnly Property Description As String
            Get
                ' The text depends on the current culture, so it is not suitable for parsing or
                ' storage.
                Return String.Format(CultureInfo.CurrentCulture, "Bandwidth filtered wave with {0} Hz.", Me._bandWidth)
            End Get
        End Property

        ''' <summary>
        ''' Convenience for setting the filtered values to the class
        ''' </summary>
        ''' <param name="newWave">The new wave data</param>
        ''' <param name="newSampleInterval">The new sample interval</param>
        ''' <param name="newBandWidth">The new bandwidth</param>
        Public Sub SetValues(ByVal newWave As Single(), ByVal newSampleInterval As Double, ByVal newBandWidth As Int32)
            ' Bandwidth and interval are stored before the notice is raised, so listeners that
            ' read Description see the new value.
            Me._bandWidth = newBandWidth
            Me.SampleInterval = newSampleInterval
            Me.Wave = newWave
            ' Description has no setter, so its change has to be announced by hand.
            Me.OnPropertyChanged(New PropertyChangedEventArgs(DescriptionPopertyName))
        End Sub

    End Class
End Namespace
