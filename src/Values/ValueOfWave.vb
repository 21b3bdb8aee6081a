' Holds a sampled wave with precision and unit, plus an optional altered version of it. When no
' altered wave is set, AlteredWave falls back to an IdentityWave over Data, or over an empty wave,
' so it never returns Nothing. GetValueByTime maps a time to the nearest sample of that altered
' wave. The XML dictionary hooks write the altered wave only when one was explicitly set, and on
' read they attach the current Data to it as its original wave.
Imports System.Xml.Serialization
Imports System.Runtime.Serialization
Imports Obdedex.MeasurementFramework.Units
Imports Obdedex.MeasurementFramework.Formats
Imports Obdedex.BuildingBlocks.Serializator
Imports System.ComponentModel
Imports Obdedex.MeasurementFramework.Common

Namespace Obdedex.MeasurementFramework.Values

''' <summary>
''' ValueOfWave stores a wave.
''' </summary>
<XmlRoot([Namespace]:="http://ns.obdedex.de/MMF/")>
Public Class ValueOfWave
    Inherits ValueWithPrecisionAndUnit(Of WaveData)

    ''' <summary>
    ''' The same key names the data member, the property-change notification and the XML dictionary
    ''' entry.
    ''' </summary>
    Public Const AlteredWavePropertyName As String = "AlteredWave"

    <DataMember(Name:=AlteredWavePropertyName)>
    Private _alteredWave As AlteredWaveData

#Region "Format"
    Public Overrides ReadOnly Property FormatType() As Type
        Get
            Return GetType(FormatForValueOfWave)
        End Get
    End Property
#End Region

    Public Property AlteredWave() As AlteredWaveData
        Get
            ' While nothing is set, each read builds a new IdentityWave. If Data is also Nothing,
            ' it uses an empty wave with start 0 and interval 1.
            If _alteredWave Is Nothing AndAlso Not Data Is Nothing Then
                Return New IdentityWave(Data)
            ElseIf _alteredWave Is Nothing Then
                Return New IdentityWave(New WaveData(New Single() {}, 0, 1))
            Else
                Return _alteredWave
            End If
        End Get
        Set(value As AlteredWaveData)
            _alteredWave = value
            OnPropertyChanged(New PropertyChangedEventArgs(AlteredWavePropertyName))
        End Set
    End Property

    Public Sub New(ByVal data As WaveData, ByVal significantDigits As Integer, ByVal unit As AtomUnit)
        MyBase.New(data, significantDigits, unit)
    End Sub

    Public Sub New(ByVal significantDigits As Integer, ByVal unit As AtomUnit)
        MyBase.New(significantDigits, unit)
    End Sub

    Public Sub New()

    End Sub

    Protected Overrides Function CreateInstanceCore() As ValueBase
        Return New ValueOfWave()
    End Function

    Public Function GetValueByTime(ByVal time As Double) As Double
        Dim aWave As AlteredWaveData = AlteredWave
        If aWave Is Nothing OrElse aWave.Wave.Count = 0 Then
            Return Double.NaN
        ElseIf aWave.StartTime > time + aWave.SampleInterval / 2 Then
            Return Double.NaN
        ElseIf aWave.EndTime < time - aWave.SampleInterval / 2 Then
            Return Double.NaN
        Else
            Dim index As Integer = GetIndexForTime(aWave, time)
            Return aWave.Wave(index)
        End If
    End Function

    Private Shared Function GetIndexForTime(waveData As WaveData, time As Double) As Integer
        ' Math.Round rounds midpoints to the even index by default. With start 0 and interval 0.1,
        ' a time of 0.34 gives 3.4, which rounds to index 3.
        Dim index As Double = Math.Round((time - waveData.StartTime) / waveData.SampleInterval)
        index = HandleIndexOnBorders(waveData, index)
        Return CInt(index)
    End Function

    Private Shared Function HandleIndexOnBorders(waveData As WaveData, index As Double) As Integer
        ' Clamps indexes that rounding pushes past either end, which can happen within the
        ' half-interval margins, into the range 0 to Count-1.
        If index > waveData.Wave.Count - 1 Then
            index = waveData.Wave.Count - 1
        ElseIf index < 0 Then
            index = 0
        End If
        Return CInt(index)
    End Function

    Protected Overrides Sub AddToWriteDictionary(ByVal dictionary As XmlElementDictionary)
        MyBase.AddToWriteDictionary(dictionary)
        ' The IdentityWave fallback is never written; only an explicitly set altered wave is.
        If _alteredWave IsNot Nothing Then
            dictionary.Add(AlteredWavePropertyName, AlteredWave)
        End If
    End Sub

    Protected Overrides Sub HandleReadDictionary(ByVal dictionary As XmlElementDictionary)
        MyBase.HandleReadDictionary(dictionary)
        If dictionary.ContainsKey(AlteredWavePropertyName) Then
            AlteredWave = CType(dictionary(AlteredWavePropertyName), AlteredWaveData)
            ' The base read runs first, so Data is already restored when it is attached to the
            ' altered wave here.
            ReinjectOriginalWaveToAlteredWave()
        End If
    End Sub

    Private Sub ReinjectOriginalWaveToAlteredWave()
        If _alteredWave IsNot Nothing Then
            AlteredWave.OriginalWaveData = Data
        End If
    End Sub

    Public Overrides Function Equals(ByVal valueBase As Object) As Boolean
        ' The altered waves are compared when either value has one set, so that both sides give
        ' the same answer.
        Dim other As ValueOfWave = TryCast(valueBase, ValueOfWave)
        If _alteredWave Is Nothing AndAlso (other Is Nothing OrElse other._alteredWave Is Nothing) Then
            Return MyBase.Equals(valueBase)
        End If
        ' When only one side has an altered wave set, the other side's getter supplies its
        ' IdentityWave fallback for the comparison.
        Return MyBase.Equals(valueBase) AndAlso AlteredWave.Equals(other.AlteredWave)
    End Function

    ''' <summary>
    ''' The altered wave is left out of the hash. Values that are equal here are also equal by the
    ''' base comparison, so they still hash alike.
    ''' </summary>
    Public Overrides Function GetHashCode() As Integer
        Return MyBase.GetHashCode()
    End Function
End Class
End Namespace
