''' <summary>
''' Models an invoice period for XML serialization, keeping start and end as nullable dates that the
''' serializer skips, while paired string properties convert them to and from invariant yyyy-MM-dd
''' text in the UBL basic-components namespace.
''' </summary>
Public Class InvoicePeriod


    Public Sub New()
        ' Deserialization runs this constructor first, so XML without a DescriptionCode element
        ' still leaves "3".
        DescriptionCode = "3"

    End Sub
    <Xml.Serialization.XmlIgnore()>
    Public Property StartDate As Date?

    <Xml.Serialization.XmlElement(ElementName:="StartDate", Namespace:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>
    Public Property StartDateString As String
        Get
            ' A missing date yields Nothing, so the element is left out; 5 March 2024 becomes
            ' 2024-03-05.
            StartDateString = If(StartDate Is Nothing, Nothing, StartDate.Value.ToString("yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture))
        End Get
        Set(value As String)
            ' Empty text clears the date; text in any other format makes ParseExact throw.
            StartDate = If(String.IsNullOrEmpty(value), New Date?, Date.ParseExact(value, "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture))
        End Set
    End Property


    <Xml.Serialization.XmlIgnore()>
    Public Property EndDate As Date?

    <Xml.Serialization.XmlElement(ElementName:="EndDate", Namespace:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>
    Public Property EndDateString As String
        Get
            EndDateString = If(EndDate Is Nothing, Nothing, EndDate.Value.ToString("yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture))
        End Get
        Set(value As String)
            EndDate = If(String.IsNullOrEmpty(value), New Date?, Date.ParseExact(value, "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture))
        End Set
    End Property


    <Xml.Serialization.XmlElement(ElementName:="Description", Namespace:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>
    Public Property Description As String

    <Xml.Serialization.XmlElement(ElementName:="DescriptionCode", Namespace:="urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2")>
    Public Property DescriptionCode As String


End Class
