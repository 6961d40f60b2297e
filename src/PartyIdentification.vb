' Maps a party identifier to a UBL cbc:ID element for XML serialization. SchemeID and ID are
' hidden from the serializer. IDSerialized builds the element from them on write and copies the
' element's attribute and text back into them on read.
Imports System.Xml.Serialization

''' <summary>
''' <cbc:ID schemeID="9934">ID</cbc:ID>
''' </summary>
<XmlType(Namespace:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>
Public Class PartyIdentification
#Disable Warning IDE1006 ' Naming Styles
  <XmlIgnore>
  Public Property SchemeID As String

  <XmlIgnore>
  Public Property ID As String

  <XmlElement("ID", Namespace:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>
  Public Property IDSerialized As PartyID
    Get
      ' A blank ID yields Nothing, so no ID element is written.
      If String.IsNullOrWhiteSpace(ID) Then Return Nothing
      Dim result As New PartyID() With {
      .Value = ID
    }

      If Not String.IsNullOrWhiteSpace(SchemeID) Then
        result.SchemeID = SchemeID
      Else
        ' Without a scheme, ID "123" becomes the text "9934:123" and no schemeID attribute is
        ' written.
        result.Value = $"9934:{ID}"
      End If
      Return result
    End Get
    Set(value As PartyID)
      SchemeID = value.SchemeID
      ID = value.Value
    End Set
  End Property

  <Serializable()>
  Public Class PartyID
#Disable Warning IDE1006 ' Naming Styles
    <XmlAttribute("schemeID")>
    Public Property SchemeID As String

    <XmlText>
    Public Property Value As String
#Enable Warning IDE1006 ' Naming Styles
  End Class
#Enable Warning IDE1006 ' Naming Styles
End Class
