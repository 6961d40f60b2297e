Namespace Tipovi

    ''' <summary>
    ''' The company's options. Text options start empty, not Nothing, because Exporter reads their
    ''' Length.
    ''' </summary>
    Public Class OpcijeTvrtka
        Public Property OIB As String = String.Empty
        Public Property NazivTvrtke As String = String.Empty
        Public Property Adresa As String = String.Empty
        Public Property AdresaKBR As String = String.Empty
        Public Property Posta As String = String.Empty
        Public Property Sjediste As String = String.Empty
        Public Property Mail As String = String.Empty
        Public Property OdgovornaOsoba As String = String.Empty
        Public Property GLN As String = String.Empty
        Public Property IBAN As String = String.Empty

        Public Property zendaLorTaxSchemeId As String = String.Empty
        Public Property zendaLorCompanyLegalForm As String = String.Empty
        Public Property zendaLorCountryCode As String = String.Empty
        Public Property zendaLorInvoiceOpisPlacanja As String = String.Empty
        ''' <summary>
        ''' The article column whose value goes out as the line's GTIN; one of ZendaLor's
        ''' TablicaEANKolona.
        ''' </summary>
        Public Property zendaLorEANArtikliKolona As String = String.Empty

        ''' <summary>
        ''' The payment service's address, ending with "/".
        ''' </summary>
        Public Property MerTpp_ProductionUrl As String = String.Empty
        Public Property MerTpp_UserName As String = String.Empty
        Public Property MerTpp_Password As String = String.Empty
        Public Property MerTpp_companyBu As String = String.Empty
        Public Property MerTpp_psuCorporateId As String = String.Empty
        Public Property MerTpp_psuCorporateIdType As String = String.Empty
        Public Property MerTpp_psuId As String = String.Empty
        Public Property MerTpp_psuIdType As String = String.Empty
        Public Property MerTpp_OpisPlacanja As String = String.Empty

        ''' <summary>
        ''' The street with the building number when it is kept apart: "Ilica" and "12" give
        ''' "Ilica 12".
        ''' </summary>
        Public Function DajPunuAdresu() As String
            Return (Adresa & " " & AdresaKBR).Trim
        End Function
    End Class

    ''' <summary>
    ''' The options of this workstation.
    ''' </summary>
    Public Class OpcijeLokalno
        Public Property ConnectionString As String = String.Empty
        ''' <summary>
        ''' The folder where the e-invoice client writes its answer files.
        ''' </summary>
        Public Property RadniDirektorij As String = String.Empty
    End Class

    ''' <summary>
    ''' The signed-in operator's options; the e-invoice classes only keep it.
    ''' </summary>
    Public Class OpcijeOperater
    End Class

End Namespace
