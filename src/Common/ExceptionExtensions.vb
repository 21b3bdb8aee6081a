Imports System.Runtime.CompilerServices

Namespace Obdedex.MeasurementFramework.Common

    ''' <summary>
    ''' Extensions of <see cref="Exception"/>.
    ''' </summary>
    Public Module ExceptionExtensions

        ''' <summary>
        ''' The key in <see cref="Exception.Data"/> under which a short label of the error is stored.
        ''' </summary>
        Private Const ShortLabelKey As String = "ShortLabel"

        ''' <summary>
        ''' Gets the short label stored in the data of the exception.
        ''' </summary>
        ''' <param name="ex">The exception to read.</param>
        ''' <returns>The stored short label, or Nothing when there is none or it is not a non-empty String.</returns>
        <Extension>
        Public Function GetShortLabelFromExceptionIfExists(ex As Exception) As String
            ' The indexer of Exception.Data returns Nothing for a missing key.
            Dim shortLabel = TryCast(ex.Data(ShortLabelKey), String)
            If String.IsNullOrEmpty(shortLabel) Then Return Nothing

            Return shortLabel
        End Function

    End Module

End Namespace
