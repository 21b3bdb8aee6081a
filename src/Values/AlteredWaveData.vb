Imports System.ComponentModel
Imports System.Runtime.Serialization

Namespace Obdedex.MeasurementFramework.Values
    ''' <summary>
    '''     Abstract class wrapping a WaveData and providing interface for transforming
    '''     </summary>
    <DataContract(Name:="AlteredWaveData", Namespace:="http://ns.vendor.example/MMF/")>
    Public MustInherit Class AlteredWaveData
        Inherits WaveData

        ''' <summary>
        ''' Indicator to notify changes of the description property
        ''' </summary>
        Public Const DescriptionPopertyName As String = "Description"

        ''' <summary>
        ''' Description of the altered wave
        ''' </summary>
        Public MustOverride ReadOnly Property Description As String

        ''' <summary>
        ''' Access to directly modify the underlying raw wave data
        ''' </summary>
        ''' <example>Wave shifting, Wave mirroring, baseline tracking, rms calculation</example>
        <IgnoreDataMember>
        Public Property OriginalWaveData As WaveData
            Get
                ' Neither this property nor _originalWave is a data member, so after
                ' deserialization this is Nothing.
                Return Me._originalWave
            End Get
            Friend Set(value As WaveData)
                ' Only this assembly can swap the source wave.
                Me._originalWave = value
            End Set
        End Property

        ''' <summary>
        ''' Constructor for the AlteredWaveData. Sets the original wave and internal wave to a default empty float[].
        '''     Initializes start time and sample interval according to the original wave
        ''' </summary>
        ''' <param name="originalWaveData">WaveData instance to be modified and altered by other classes</param>
        Public Sub New(ByVal originalWaveData As WaveData)
            ' originalWaveData must not be Nothing. The samples start empty until a derived class
            ' sets Wave, while start time and sample interval are taken from the original.
            MyBase.New(New Single() {}, originalWaveData.StartTime, originalWaveData.SampleInterval)
            Me._originalWave = originalWaveData
        End Sub

        Private _originalWave As WaveData

    End Class
End Namespace
