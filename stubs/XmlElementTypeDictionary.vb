' Small stand-in for the maker's own serialization library (Obdedex.BuildingBlocks.Serializator),
' which no package registry serves. It replaces Obdedex.BuildingBlocks.Serializator.XmlElementTypeDictionary.

Namespace Obdedex.BuildingBlocks.Serializator

    ''' <summary>
    ''' Element local name to the type an entry is read as by
    ''' <see cref="XmlSerializator.ReadXml(System.Xml.XmlReader, XmlElementTypeDictionary)"/>.
    ''' </summary>
    Public Class XmlElementTypeDictionary
        Inherits Dictionary(Of String, Type)
    End Class

End Namespace
