Public Class ERacunRacun
    Public Function DajXmlRacunInvoice(RedakRacun As DataRow, RedciArtikli() As DataRow, RedciPorezi() As DataRow) As String
        Throw New NotImplementedException
    End Function
End Class
Public Class ERacunGeneralDokument
    Public Function DajXmlGeneralDocument(NAZIV_SENDER As String, OIB_SENDER As String, MAIL_SENDER As String, NAZIV_PRIMATELJ As String, OIB_PRIMATELJ As String, MAIL_PRIMATELJ As String, BROJ_RACUNA As String, DATUM_RACUNA As String, VRIJEME_RACUNA As String, FULL_FILE_NAME As String, Privitci As String) As String
        Throw New NotImplementedException
    End Function
End Class
