' Wraps a WaveData as an altered wave that keeps the original's samples and has an empty
' description.
Imports System.Runtime.Serialization

Namespace Obdedex.MeasurementFramework.Values
    <DataContract(Name:="IdentityWave", Namespace:="http://ns.vendor.example/MMF/")>
    Public Class IdentityWave
        Inherits AlteredWaveData

        Public Sub New(waveData As WaveData)
            MyBase.New(waveData)
            ' Replaces the empty sample array set by the base constructor with the original's
            ' Wave.
            Me.Wave = waveData.Wave()
        End Sub
        <IgnoreDataMember>
        Public Overrides ReadOnly Property Description As String
            Get
                Return String.Empty
            End Get
        End Property
    End Class
End Namespace
