Imports Obdedex.MeasurementFramework.Algorithms.Management

Namespace Obdedex.MeasurementFramework.Formats
    ''' <summary>
    ''' Pairs one ROI algorithm factory with the collection its formatted results are shown in.
    ''' </summary>
    Public Class RoiAlgorithmCalculator

        Private ReadOnly _factory As MeasurementItemFromAlgorithmFactoryForRoi
        Private ReadOnly _target As ObservableFormattedMeasurementItemCollection

        Public Sub New(factory As MeasurementItemFromAlgorithmFactoryForRoi, target As ObservableFormattedMeasurementItemCollection)
            _factory = factory
            _target = target
        End Sub

        ''' <summary>
        ''' Makes the result items from the waves cut to the ROI.
        ''' </summary>
        Public ReadOnly Property Factory As MeasurementItemFromAlgorithmFactoryForRoi
            Get
                Return _factory
            End Get
        End Property

        ''' <summary>
        ''' Receives the formatted results. Several calculators may share one target.
        ''' </summary>
        Public ReadOnly Property Target As ObservableFormattedMeasurementItemCollection
            Get
                Return _target
            End Get
        End Property

    End Class
End Namespace
