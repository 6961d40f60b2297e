' Defines small types that XmlSerializer maps to invoice XML elements, each putting its Value in
' the element text and its qualifiers in attributes.
Imports System.Xml.Serialization

''' <summary>
''' erac:InvoiceLine/cac:Item/cac:CommodityClassification/cbc:ItemClassificationCode
''' </summary>
Public Class ItemClassificationCode
    ''' <summary>
    ''' Attribute properties left Nothing are left out of the serialized element.
    ''' </summary>
    <XmlAttribute("listID")> Public Property ListID As String
    <XmlAttribute("listVersionID")> Public Property ListVersionID As String
    <XmlAttribute("listAgencyID")> Public Property ListAgencyID As String
    <XmlText> Public Property Value As String
End Class

''' <summary>
''' erac:InvoiceLine/cbc:InvoicedQuantity
''' </summary>
Public Class InvoicedQuantity
    <XmlAttribute("unitCode")> Public Property UnitCode As String
    ''' <summary>
    ''' XmlSerializer writes a Decimal in invariant culture, so 12.5 is written as "12.5".
    ''' </summary>
    <XmlText> Public Property Value As Decimal
End Class

''' <summary>
''' Znesek
''' </summary>
Public Class Amount
    <XmlAttribute("currencyID")> Public Property currencyID As String
    <XmlText> Public Property Value As Decimal
End Class
