''' <summary>
''' Holds an XML text identifier whose scheme travels in a schemeID attribute.
''' </summary>
Public Class EndpointID
    <Xml.Serialization.XmlAttribute("schemeID")>
    Public Property SchemeID As String
    <Xml.Serialization.XmlText()>
    Public Property Value As String
End Class
