' Lazily creates one shared ExportFormatDictionary on first read and returns it as ListFormats;
' the private constructor prevents instances.
Namespace Obdedex.MeasurementFramework.Formats

	Public NotInheritable Class ListFormatFactory

		Private Sub New()
		End Sub

		Private Shared _formats As ExportFormatDictionary
		Public Shared ReadOnly Property ListFormats As FormatDictionary
			Get
				If _formats Is Nothing Then
					' Page 12
					_formats = New ExportFormatDictionary()
				End If
				Return _formats
			End Get
		End Property

	End Class

End Namespace
