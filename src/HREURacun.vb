Imports System.Xml.Serialization

''' <summary>
''' The HR e-invoice (UBL 2.1 Invoice) that Exporter builds. Each aggregate class is typed in the
''' basic-components namespace, so its plain members are cbc: elements; the members that are
''' aggregates name the cac: namespace. Members are declared in the order UBL sets.
''' </summary>
<XmlRoot("Invoice", Namespace:=HREURacun.NsInvoice)>
Public Class HREURacun
    Public Const NsInvoice As String = "urn:oasis:names:specification:ubl:schema:xsd:Invoice-2"
    Public Const NsCac As String = "urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2"
    Public Const NsCbc As String = "urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2"

    <XmlElement(Namespace:=NsCbc)> Public Property ID As String
    ''' <summary>
    ''' DataType date makes XmlSerializer write only the day, in yyyy-MM-dd form with no time part.
    ''' Being a Date it is always written, and a value never set comes out as Date.MinValue's day.
    ''' </summary>
    <XmlElement(Namespace:=NsCbc, DataType:="date")> Public Property IssueDate As Date
    <XmlElement(Namespace:=NsCbc)> Public Property InvoiceTypeCode As String
    <XmlElement(Namespace:=NsCbc)> Public Property DocumentCurrencyCode As String
    ''' <summary>
    ''' The operator who made the invoice; kept with the object, not written to the UBL body.
    ''' </summary>
    <XmlIgnore> Public Property OznakaOperater As String
    <XmlElement(Namespace:=NsCbc)> Public Property BuyerReference As String
    ''' <summary>
    ''' XmlSerializer leaves out reference members that are Nothing, so each optional reference
    ''' appears only when the caller sets it.
    ''' </summary>
    <XmlElement(Namespace:=NsCac)> Public Property OrderReference As OrderReference
    <XmlElement(Namespace:=NsCac)> Public Property DespatchDocumentReference As DespatchDocumentReference
    <XmlElement(Namespace:=NsCac)> Public Property ReceiptDocumentReference As ReceiptDocumentReference
    <XmlElement(Namespace:=NsCac)> Public Property OriginatorDocumentReference As OriginatorDocumentReference
    <XmlElement(Namespace:=NsCac)> Public Property ContractDocumentReference As ContractDocumentReference
    <XmlElement(Namespace:=NsCac)> Public Property ProjectReference As ProjectReference
    <XmlElement(Namespace:=NsCac)> Public Property AccountingSupplierParty As AccountingSupplierParty
    <XmlElement(Namespace:=NsCac)> Public Property AccountingCustomerParty As AccountingCustomerParty
    <XmlElement(Namespace:=NsCac)> Public Property Delivery As Delivery
    <XmlElement(Namespace:=NsCac)> Public Property PaymentMeans As PaymentMeans
    ''' <summary>
    ''' Each item becomes its own cac:AllowanceCharge directly under Invoice, with no wrapping list
    ''' element. The list exists from construction so items can be added at once, and an empty list
    ''' writes nothing.
    ''' </summary>
    <XmlElement(Namespace:=NsCac)> Public Property AllowanceCharge As New List(Of AllowanceCharge)
    <XmlElement(Namespace:=NsCac)> Public Property TaxTotal As TaxTotal
    <XmlElement(Namespace:=NsCac)> Public Property LegalMonetaryTotal As LegalMonetaryTotal
    ''' <summary>
    ''' Written the same way as AllowanceCharge, but this list starts as Nothing. The caller
    ''' therefore assigns a list before adding lines, and while it is Nothing no cac:InvoiceLine is
    ''' written.
    ''' </summary>
    <XmlElement(Namespace:=NsCac)> Public Property InvoiceLine As List(Of InvoiceLine)
End Class

''' <summary>
''' ID has no namespace of its own, so it takes cbc from XmlType, and OrderReference comes out as
''' cac:OrderReference holding cbc:ID.
''' </summary>
<XmlType(Namespace:=HREURacun.NsCbc)>
Public Class OrderReference
    Public Property ID As String
End Class

<XmlType(Namespace:=HREURacun.NsCbc)>
Public Class DespatchDocumentReference
    Public Property ID As String
End Class

<XmlType(Namespace:=HREURacun.NsCbc)>
Public Class ContractDocumentReference
    Public Property ID As String
End Class

<XmlType(Namespace:=HREURacun.NsCbc)>
Public Class ReceiptDocumentReference
    Public Property ID As String
End Class

''' <summary>
''' Holds its Party from the start, so the caller can set its members at once.
''' </summary>
<XmlType(Namespace:=HREURacun.NsCbc)>
Public Class AccountingSupplierParty
    <XmlElement(Namespace:=HREURacun.NsCac)> Public Property Party As New Party
End Class

<XmlType(Namespace:=HREURacun.NsCbc)>
Public Class AccountingCustomerParty
    ''' <summary>
    ''' Like the supplier side, the Party exists from construction, so its members can be set at
    ''' once.
    ''' </summary>
    <XmlElement(Namespace:=HREURacun.NsCac)> Public Property Party As New Party
End Class

<XmlType(Namespace:=HREURacun.NsCbc)>
Public Class Party
    ''' <summary>
    ''' With no XmlElement namespace this is written as cbc:EndpointID. Its type carries a SchemeID
    ''' and a Value, as ItemIdentification's getter shows.
    ''' </summary>
    Public Property EndpointID As EndpointID
    <XmlElement(Namespace:=HREURacun.NsCac)> Public Property PartyIdentification As PartyIdentification
    <XmlElement(Namespace:=HREURacun.NsCac)> Public Property PartyName As PartyName
    <XmlElement(Namespace:=HREURacun.NsCac)> Public Property PostalAddress As PostalAddress
    <XmlElement(Namespace:=HREURacun.NsCac)> Public Property PartyTaxScheme As PartyTaxScheme
    <XmlElement(Namespace:=HREURacun.NsCac)> Public Property PartyLegalEntity As PartyLegalEntity
    <XmlElement(Namespace:=HREURacun.NsCac)> Public Property Contact As Contact
End Class

<XmlType(Namespace:=HREURacun.NsCbc)>
Public Class PartyName
    Public Property Name As String
End Class

<XmlType(Namespace:=HREURacun.NsCbc)>
Public Class PostalAddress
    Public Property StreetName As String
    Public Property BuildingNumber As String
    Public Property CityName As String
    Public Property PostalZone As String
    <XmlElement(Namespace:=HREURacun.NsCac)> Public Property AddressLine As AddressLine
    <XmlElement(Namespace:=HREURacun.NsCac)> Public Property Country As Country
End Class

<XmlType(Namespace:=HREURacun.NsCbc)>
Public Class AddressLine
    Public Property Line As String
End Class

<XmlType(Namespace:=HREURacun.NsCbc)>
Public Class Country
    Public Property IdentificationCode As String
End Class

<XmlType(Namespace:=HREURacun.NsCbc)>
Public Class PartyTaxScheme
    Public Property CompanyID As String
    <XmlElement(Namespace:=HREURacun.NsCac)> Public Property TaxScheme As TaxScheme
End Class

<XmlType(Namespace:=HREURacun.NsCbc)>
Public Class TaxScheme
    Public Property ID As String
End Class

<XmlType(Namespace:=HREURacun.NsCbc)>
Public Class PartyLegalEntity
    Public Property RegistrationName As String
    Public Property CompanyID As String
    Public Property CompanyLegalForm As String
End Class

<XmlType(Namespace:=HREURacun.NsCbc)>
Public Class Contact
    Public Property Name As String
    Public Property ElectronicMail As String
End Class

<XmlType(Namespace:=HREURacun.NsCbc)>
Public Class Delivery
    ''' <summary>
    ''' Being a Date, this element is always present once a Delivery is attached; DataType date
    ''' drops the time of day.
    ''' </summary>
    <XmlElement(DataType:="date")> Public Property ActualDeliveryDate As Date
    <XmlElement(Namespace:=HREURacun.NsCac)> Public Property DeliveryLocation As DeliveryLocation
    <XmlElement(Namespace:=HREURacun.NsCac)> Public Property DeliveryParty As DeliveryParty
End Class

<XmlType(Namespace:=HREURacun.NsCbc)>
Public Class DeliveryLocation
    ''' <summary>
    ''' An EndpointID here too, written as cbc:ID and carrying the same SchemeID and Value pair as
    ''' Party's EndpointID.
    ''' </summary>
    Public Property ID As EndpointID
End Class

<XmlType(Namespace:=HREURacun.NsCbc)>
Public Class DeliveryParty
    <XmlElement(Namespace:=HREURacun.NsCac)> Public Property PartyName As PartyName
End Class

<XmlType(Namespace:=HREURacun.NsCbc)>
Public Class PaymentMeans
    Public Property PaymentMeansCode As String
    ''' <summary>
    ''' Always written as a plain date; a PaymentMeans whose due date is never set gives
    ''' Date.MinValue's day.
    ''' </summary>
    <XmlElement(DataType:="date")> Public Property PaymentDueDate As Date
    Public Property InstructionNote As String
    Public Property PaymentID As String
    <XmlElement(Namespace:=HREURacun.NsCac)> Public Property PayeeFinancialAccount As PayeeFinancialAccount
End Class

<XmlType(Namespace:=HREURacun.NsCbc)>
Public Class PayeeFinancialAccount
    Public Property ID As String
End Class

<XmlType(Namespace:=HREURacun.NsCbc)>
Public Class AllowanceCharge
    ''' <summary>
    ''' Kept as text, so whatever the caller puts here is written unchanged as cbc:ChargeIndicator.
    ''' </summary>
    Public Property ChargeIndicator As String
    Public Property AllowanceChargeReason As String
    Public Property Amount As Amount
    <XmlElement(Namespace:=HREURacun.NsCac)> Public Property TaxCategory As TaxCategory
End Class

<XmlType(Namespace:=HREURacun.NsCbc)>
Public Class TaxCategory
    Public Property ID As String
    ''' <summary>
    ''' A Decimal is always written, so a category with no rate still carries cbc:Percent with 0.
    ''' XmlSerializer formats it with the invariant culture, so it uses a decimal point whatever the
    ''' machine's culture and keeps the value's own scale: 25.00 gives 25.00.
    ''' </summary>
    Public Property Percent As Decimal
    Public Property TaxExemptionReason As String
    ''' <summary>
    ''' The same TaxScheme class that PartyTaxScheme uses, written as cac:TaxScheme holding cbc:ID.
    ''' </summary>
    <XmlElement(Namespace:=HREURacun.NsCac)> Public Property TaxScheme As TaxScheme
End Class

''' <summary>
''' Holds its TaxSubtotal list from the start, so subtotals can be added at once.
''' </summary>
<XmlType(Namespace:=HREURacun.NsCbc)>
Public Class TaxTotal
    Public Property TaxAmount As Amount
    ''' <summary>
    ''' Each subtotal becomes its own repeated cac:TaxSubtotal after cbc:TaxAmount, with no wrapper
    ''' element; an empty list writes none.
    ''' </summary>
    <XmlElement(Namespace:=HREURacun.NsCac)> Public Property TaxSubtotal As New List(Of TaxSubtotal)
End Class

<XmlType(Namespace:=HREURacun.NsCbc)>
Public Class TaxSubtotal
    Public Property TaxableAmount As Amount
    Public Property TaxAmount As Amount
    <XmlElement(Namespace:=HREURacun.NsCac)> Public Property TaxCategory As TaxCategory
End Class

<XmlType(Namespace:=HREURacun.NsCbc)>
Public Class LegalMonetaryTotal
End Class

<XmlType(Namespace:=HREURacun.NsCbc)>
Public Class InvoiceLine
    Public Property ID As String
    Public Property InvoicedQuantity As InvoicedQuantity
    Public Property LineExtensionAmount As Amount
    ''' <summary>
    ''' A per-line TaxTotal reuses the invoice-level class, so it too starts with an empty
    ''' TaxSubtotal list ready for Add.
    ''' </summary>
    <XmlElement(Namespace:=HREURacun.NsCac)> Public Property TaxTotal As TaxTotal
    <XmlElement(Namespace:=HREURacun.NsCac)> Public Property Item As Item
    <XmlElement(Namespace:=HREURacun.NsCac)> Public Property Price As Price
End Class

<XmlType(Namespace:=HREURacun.NsCbc)>
Public Class Item
    Public Property Description As String
    Public Property Name As String
    ''' <summary>
    ''' The three identifications share one class, but each element is named after its property.
    ''' They come out as cac:BuyersItemIdentification, cac:SellersItemIdentification and
    ''' cac:AdditionalItemIdentification, each holding a cbc:ID.
    ''' </summary>
    <XmlElement(Namespace:=HREURacun.NsCac)> Public Property BuyersItemIdentification As ItemIdentification
    <XmlElement(Namespace:=HREURacun.NsCac)> Public Property SellersItemIdentification As ItemIdentification
    <XmlElement(Namespace:=HREURacun.NsCac)> Public Property AdditionalItemIdentification As ItemIdentification
    <XmlElement(Namespace:=HREURacun.NsCac)> Public Property CommodityClassification As CommodityClassification
    ''' <summary>
    ''' TaxCategory reused under another element name: cac:ClassifiedTaxCategory, with the same
    ''' cbc:ID, cbc:Percent, cbc:TaxExemptionReason and cac:TaxScheme children.
    ''' </summary>
    <XmlElement(Namespace:=HREURacun.NsCac)> Public Property ClassifiedTaxCategory As TaxCategory
End Class

''' <summary>
''' cbc:ID with the optional schemeID attribute, e.g. schemeID "GTIN".
''' </summary>
<XmlType(Namespace:=HREURacun.NsCbc)>
Public Class ItemIdentification
    ''' <summary>
    ''' ID and SchemeID are what callers set and read. XmlIgnore keeps them out of the output, so
    ''' the value is written only once, through IDSerialized.
    ''' </summary>
    <XmlIgnore> Public Property ID As String
    <XmlIgnore> Public Property SchemeID As String

    ''' <summary>
    ''' No namespace is given here, so the element takes the type's cbc namespace and is written as
    ''' cbc:ID.
    ''' </summary>
    <XmlElement("ID")>
    Public Property IDSerialized As EndpointID
        Get
            ' Builds a new EndpointID on every read from the two plain properties, so a change
            ' made on the returned object is lost. For example, ID "123" with SchemeID "GTIN"
            ' yields an EndpointID with Value "123" and SchemeID "GTIN"; to change it, set ID or
            ' SchemeID.
            Return New EndpointID With {.SchemeID = SchemeID, .Value = ID}
        End Get
        Set(value As EndpointID)
            ' Runs when XmlSerializer reads an invoice back: the element's SchemeID and Value are
            ' copied into the plain properties, so later reads of IDSerialized rebuild the same
            ' pair.
            SchemeID = value.SchemeID
            ID = value.Value
        End Set
    End Property
End Class

<XmlType(Namespace:=HREURacun.NsCbc)>
Public Class CommodityClassification
    Public Property ItemClassificationCode As ItemClassificationCode
End Class

<XmlType(Namespace:=HREURacun.NsCbc)>
Public Class Price
    Public Property PriceAmount As Amount
    ''' <summary>
    ''' Reuses the InvoicedQuantity type, but the element is named after the property, so it is
    ''' written as cbc:BaseQuantity.
    ''' </summary>
    Public Property BaseQuantity As InvoicedQuantity
End Class
