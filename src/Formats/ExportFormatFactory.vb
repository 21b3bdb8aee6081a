Namespace Obdedex.MeasurementFramework.Formats

	''' <summary>
	''' This class provides singletons for all standard formats.
	''' </summary>
	Public NotInheritable Class ExportFormatFactory

		Private Sub New()
		End Sub

		Private Shared _formats As ExportFormatDictionary
		''' <summary>
		''' Created on first access and then shared; ListFormatFactory holds a separate dictionary
		''' of the same type.
		''' </summary>
		Public Shared ReadOnly Property StandardFormats As FormatDictionary
			Get
				If _formats Is Nothing Then
					' Page 11
					_formats = New ExportFormatDictionary()
				End If
				Return _formats
			End Get
		End Property

	End Class

End Namespace
