' Holds one shared empty device type, created on first access to Empty and returned on every later
' access.
Namespace Obdedex.MeasurementFramework.Types
    Public NotInheritable Class StandardDeviceTypes
        Private Sub New()
        End Sub

        Private Shared Labels As LabelResourceManager = New LabelResourceManager(GetType(LabelResourceManager))

        Private Shared _empty As DeviceType
        Public Shared ReadOnly Property Empty As DeviceType
            Get
                ' Built only while the field is still Nothing, so the label lookup happens once.
                If _empty Is Nothing Then
                    _empty = New DeviceType(New Guid("8F2B7C51-D6A4-4E0B-B3C9-72E15A0D9F63"), Labels.LabelResource("DeviceTypeEmpty"))
                End If

                Return _empty
            End Get
        End Property

    End Class

End Namespace
