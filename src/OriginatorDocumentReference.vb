' Maps an originator document reference to UBL XML, with its ID element in the basic-components
' namespace.
Imports System.Xml.Serialization

<XmlRoot("OriginatorDocumentReference", Namespace:="urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2")>
Public Class OriginatorDocumentReference

    <XmlElement("ID", Namespace:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>
    Public Property ID As String

End Class
