' Small stand-in for the maker's own serialization library (Obdedex.BuildingBlocks.Serializator),
' which no package registry serves. It replaces Obdedex.BuildingBlocks.Serializator.XmlElementDictionary.

Namespace Obdedex.BuildingBlocks.Serializator

    ''' <summary>
    ''' The entries written or read by <see cref="XmlSerializator"/>: element local name to value.
    ''' A value may be Nothing.
    ''' </summary>
    Public Class XmlElementDictionary
        Inherits Dictionary(Of String, Object)
    End Class

End Namespace
