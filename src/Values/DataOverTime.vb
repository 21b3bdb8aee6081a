Imports System.Runtime.Serialization

Namespace Obdedex.MeasurementFramework.Values

''' <summary>
''' Data over Time is the base class of all data structures depending on seconds, like the <see cref="WaveData"/>, that contains samples within evenly spaced seconds.
''' </summary>
<DataContract([Namespace]:="http://ns.obdedex.de/MMF/")>
Public MustInherit Class DataOverTime
    ''' <summary>
    ''' Gets the startTime in seconds of this <see cref="DataOverTime"/>.
    ''' </summary>
    ''' <value>Time in Seconds.</value>
    Public MustOverride ReadOnly Property StartTime() As Double

    ''' <summary>
    ''' Gets the duration in seconds of this <see cref="DataOverTime"/>.
    ''' </summary>
    ''' <value>Time in Seconds.</value>
    Public MustOverride ReadOnly Property Duration() As Double

    ''' <summary>
    ''' Gets the endTime in seconds of this <see cref="DataOverTime"/>.
    ''' </summary>
    ''' <value>Time in Seconds.</value>
    Public MustOverride ReadOnly Property EndTime() As Double

    ''' <summary>
    ''' Gets the maximum value of this <see cref="DataOverTime"/>.
    ''' </summary>
    Public MustOverride ReadOnly Property MaxValue() As Double

    ''' <summary>
    ''' Gets the minimum value of this <see cref="DataOverTime"/>.
    ''' </summary>
    Public MustOverride ReadOnly Property MinValue() As Double
End Class
End Namespace
