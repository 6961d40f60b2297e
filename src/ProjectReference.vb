' Serializes a project reference as a UBL ProjectReference root element whose cbc:ID child carries
' the ID text.
Imports System.Xml.Serialization

<XmlRoot("ProjectReference", Namespace:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")>
Public Class ProjectReference
#Disable Warning IDE1006 ' Naming Styles
  <XmlElement("ID", Namespace:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>
  Public Property ID As String
#Enable Warning IDE1006 ' Naming Styles
End Class
