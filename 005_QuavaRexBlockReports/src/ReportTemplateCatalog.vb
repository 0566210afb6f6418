' Serializes to XML the imported templates together with a list of template names recorded as
' deleted.
Imports System.Xml.Serialization

<XmlRoot("ReportTemplates")>
Public Class ReportTemplateCatalog

    <XmlArray("Templates"), XmlArrayItem("Template")>
    Public Property Templates As New List(Of PlantillaImportadaNueva)()

    <XmlArray("DeletedNames"), XmlArrayItem("Name")>
    Public Property DeletedNames As New List(Of String)()

End Class
