' Sends one document at a time through an external sender program and records each accepted send
' in SQLite. Callers fill three in-memory tables: documents, taxes and articles, linked by
' IDDokument. A send builds XML from one document's rows, or from plain field values for a general
' document, and writes it as invoice.xml in the working directory. It then runs the sender
' executable and waits for it to exit, and reads the response.xml it leaves there. A reply with no
' error passes its Id and Date to DodajRedakRacun, which stores the record in one transaction.
' PopuniDodatno copies extra reference and delivery columns into loaded document rows.
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Data.SQLite
Imports System.IO
''' <summary>
''' Sends invoices and general documents through the external sender. After a reply it records each
''' document in the ZendaLor table, keeps the in-memory table of the ZendaLor object in step, and
''' marks the document as sent.
''' </summary>
Public Class ZendaLorSlanjeRacuna
    ''' <summary>
    ''' One row per document. Its auto-increment RBR is the key DodajRedakRacun uses to find the row
    ''' whose POSLANO it sets to 1.
    ''' </summary>
    Private _TablicaDokumenti As DataTable
    ''' <summary>
    ''' Supplies the sender credentials, the executable path and the working-directory cleanup. Its
    ''' own TablicaDokumenti is updated after each stored send; DodajRedakRacun skips that update
    ''' when this is Nothing.
    ''' </summary>
    Private eRacunBaza As ZendaLor
    ''' <summary>
    ''' Each database method opens and closes its own connection with this string.
    ''' </summary>
    Private Property ConnString As String
    ''' <summary>
    ''' The reply is read from the document's second child node. That node must be the element
    ''' holding Error, Id and Date, so exactly one node, such as an XML declaration, must come
    ''' before it.
    ''' </summary>
    Private xmlOdgovor As XmlDocument
    ''' <summary>
    ''' Both send methods clear this first and set it only when the reply has no error. After a
    ''' failed send it is empty unless the later database step failed.
    ''' </summary>
    Private _TrenutniElectronicID As String = String.Empty
    Property TablicaDokumenti As DataTable
        Get
            Return _TablicaDokumenti
        End Get
        Set(ByVal value As DataTable)
            _TablicaDokumenti = value
        End Set
    End Property
    Property TrenutniElectronicID As String
        Get
            Return _TrenutniElectronicID
        End Get
        Set(ByVal value As String)
            _TrenutniElectronicID = value
        End Set
    End Property
    Private _TablicaPorezi As DataTable

    Property TablicaPorezi As DataTable
        Get
            Return _TablicaPorezi
        End Get
        Set(ByVal value As DataTable)
            _TablicaPorezi = value
        End Set
    End Property
    Private _TablicaArtikli As DataTable

    Property TablicaArtikli As DataTable
        Get
            Return _TablicaArtikli
        End Get
        Set(ByVal value As DataTable)
            _TablicaArtikli = value
        End Set
    End Property
    ''' <summary>
    ''' Builds the empty schemas of the three tables. The constructor ignores the return value,
    ''' which is always 0.
    ''' </summary>
    Private Function InicijalizirajTablice() As Byte
        _TablicaDokumenti = New DataTable("Dokumenti")
        With _TablicaDokumenti.Columns
            .Add("IDDokument", GetType(Integer))
            .Add("NAZIV_SENDER", GetType(String))
            .Add("OIB_SENDER", GetType(String))
            .Add("MAIL_SENDER", GetType(String))
            .Add("NAZIV_PRIMATELJ", GetType(String))
            .Add("OIB_PRIMATELJ", GetType(String))
            .Add("MAIL_PRIMATELJ", GetType(String))
            .Add("SifraFina", GetType(String))
            .Add("BROJ_RACUNA", GetType(String))
            .Add("DATUM_RACUNA", GetType(String))
            .Add("VRIJEME_RACUNA", GetType(String))
            .Add("FILE_NAME", GetType(String))
            .Add("FULL_FILE_NAME", GetType(String))
            .Add("MODEL", GetType(String))
            .Add("POZIV_NA_BROJ", GetType(String))
            .Add("VALUTA", GetType(String))
            .Add("DATUM_PLACANJA", GetType(String))
            .Add("DATUM_OTPREME", GetType(String))
            .Add("ADRESA_PRIMATELJ", GetType(String))
            .Add("GLN_PRIMATELJ", GetType(String))
            .Add("SJEDISTE_PRIMATELJ", GetType(String))
            .Add("POSTA_PRIMATELJ", GetType(String))
            .Add("POPUST", GetType(Decimal))
            .Add("IZNOS_BEZ_POREZA", GetType(Decimal))
            .Add("IZNOS_POREZA", GetType(Decimal))
            .Add("IZNOS_UKUPNO", GetType(Decimal))
            .Add("KOMENTAR", GetType(String))
            .Add("KONTAKT_PRIMATELJ", GetType(String))
            .Add("RefNarudzbenica", GetType(String))
            .Add("RefOtpremnica", GetType(String))
            .Add("RefPonuda", GetType(String))
            .Add("RefUgovor", GetType(String))
            .Add("RefPrimka", GetType(String))
            .Add("RefProjekt", GetType(String))
            .Add("RefKupac", GetType(String))
            .Add("RefDatum", GetType(String))
            .Add("DeliveryID", GetType(String))
            .Add("DeliveryCity", GetType(String))
            .Add("DeliveryAdress", GetType(String))
            .Add("ElectronicID", GetType(String))
            .Add("Privitci", GetType(String))
            .Add("POSLANO", GetType(Integer))
            .Add("Vrsta", GetType(String))
            ' POSLANO starts at 0 for each new row; only DodajRedakRacun sets it to 1.
            .Item("POSLANO").AllowDBNull = False
            .Item("POSLANO").DefaultValue = 0

            ' With the default seed 0 and step 1, the first rows get RBR 0, 1, 2 and so on. This
            ' gives each row a unique number within the table.
            .Add("RBR", GetType(Integer))
            .Item("RBR").AutoIncrement = True
            .Item("RBR").AllowDBNull = False

            ' When this is non-empty, the stored record with that ID is deleted before the new one
            ' is inserted, and the matching in-memory row is reused.
            .Add("StariElectronicID", GetType(String))

            ' Amounts can't be DBNull and default to 0, so the expression column below always
            ' yields a number.
            .Item("POPUST").AllowDBNull = False
            .Item("IZNOS_BEZ_POREZA").AllowDBNull = False
            .Item("IZNOS_POREZA").AllowDBNull = False
            .Item("IZNOS_UKUPNO").AllowDBNull = False

            .Item("POPUST").DefaultValue = 0
            .Item("IZNOS_BEZ_POREZA").DefaultValue = 0
            .Item("IZNOS_POREZA").DefaultValue = 0
            .Item("IZNOS_UKUPNO").DefaultValue = 0

            ' Computed and read-only. For example, IZNOS_BEZ_POREZA 100 and POPUST 5 give 105.
            .Add("IZNOS_BEZ_POREZA_I_POPUSTA", GetType(Decimal), "IZNOS_BEZ_POREZA + POPUST")


        End With
        ' Tax lines of a document, matched by IDDokument and read in RBR order.
        _TablicaPorezi = New DataTable("Porezi")
        With _TablicaPorezi.Columns
            .Add("IDDokument", GetType(Integer))
            .Add("TBP", GetType(Integer))
            .Add("POREZ_UKUPNO", GetType(Decimal))
            .Add("OPOREZIV_PROMET", GetType(Decimal))
            .Add("POREZ_STOPA", GetType(Decimal))
            .Add("CategoryID", GetType(String))
            .Add("CategoryName", GetType(String))
            .Add("SchemeName", GetType(String))
            .Add("SchemeTaxTypeCode", GetType(String))
            .Add("XMLReason", GetType(String))

            .Add("RBR", GetType(Integer))
            .Item("RBR").AutoIncrement = True
            .Item("RBR").AllowDBNull = False
            .Add("AvansHandlan", GetType(Integer))

        End With
        ' Article lines of a document. Here RBR is a plain column, so the caller sets it to fix
        ' the line order that the send reads them in.
        _TablicaArtikli = New DataTable("Artikli")
        With _TablicaArtikli.Columns
            .Add("IDDokument", GetType(Integer))
            .Add("TBP", GetType(Integer))
            .Add("Naziv", GetType(String))
            .Add("GTIN", GetType(String))
            .Add("Cijena", GetType(Decimal))
            .Add("unitCode", GetType(String))
            .Add("InvoicedQuantity", GetType(Decimal))
            .Add("LineExtensionAmount", GetType(Decimal))
            .Add("TaxableAmount", GetType(Decimal))
            .Add("TaxAmount", GetType(Decimal))
            .Add("AllowanceChargeAmount", GetType(Decimal))
            .Add("MultiplierFactorNumeric", GetType(Decimal))
            .Add("POREZ_STOPA", GetType(Decimal))
            .Add("CategoryID", GetType(String))
            .Add("CategoryName", GetType(String))
            .Add("SchemeName", GetType(String))
            .Add("SchemeTaxTypeCode", GetType(String))
            .Add("XMLReason", GetType(String))
            .Add(New DataColumn("RBR", GetType(Integer)))
        End With
        Return 0
    End Function
    ''' <summary>
    ''' The tables are created before anything else, so the table properties return usable tables
    ''' right after construction.
    ''' </summary>
    Public Sub New(ByVal m_zendaLorBaza As ZendaLor, ByVal m_conn_string As String)
        InicijalizirajTablice()
        eRacunBaza = m_zendaLorBaza
        Me.ConnString = m_conn_string
    End Sub
    ''' <summary>
    ''' Returns True only when the reply carries no error and DodajRedakRacun stores the record.
    ''' Every failure is shown in a message box and yields False. strXml keeps the generated XML
    ''' even if sending fails later. When the generated XML is empty, nothing is run and False comes
    ''' back with no message.
    ''' </summary>
    Public Function SaljiXMLInvoice(ByVal RedakRacun As DataRow, ByVal vrsta As Integer, ByRef strXml As String) As Boolean
        strXml = String.Empty
        Dim Povrat As Boolean
        ' Once response.xml exists, this switches to the reading-error text, so the message box
        ' shows which phase failed.
        Dim strUpozorenje As String = "Došlo je do greške kod slanja dokumenta !"
        _TrenutniElectronicID = String.Empty
        Try
            ' Both lookups filter by this document's IDDokument and sort by RBR, so lines keep the
            ' order they were entered in.
            Dim RedciArtikli As DataRow() = _TablicaArtikli.Select("IDDokument = " & RedakRacun("IDDokument").ToString, "RBR")

            Dim RedciPorezi As DataRow() = _TablicaPorezi.Select("IDDokument =" & RedakRacun("IDDokument").ToString, "RBR")
            Dim obj_ERacunRacun As New ERacunRacun
            strXml = obj_ERacunRacun.DajXmlRacunInvoice(RedakRacun, RedciArtikli, RedciPorezi)
            obj_ERacunRacun = Nothing
            If strXml.Length > 0 Then
                ' An earlier reply is removed first, so only this send's response.xml is read.
                eRacunBaza.OcistiEDirektorij()
                ' If writing invoice.xml fails, the sender is not run. Since the directory was
                ' just cleaned, no response.xml is found and "Server nije odgovorio" is raised.
                If NapraviXmlRacun(strXml, kOpcijeLokalno.RadniDirektorij & "\invoice.xml") = True Then
                    Dim pProcess As New Process
                    With pProcess.StartInfo
                        ' The file name and output directory are quoted so a working directory
                        ' with spaces still parses as one argument. The sender must write
                        ' response.xml into that output directory.
                        Dim cmd_line As String = "-method send "
                        cmd_line &= "-id " & eRacunBaza.eUserName & " "
                        cmd_line &= "-pass " & eRacunBaza.ePassword & " "
                        cmd_line &= "-oib " & kOpcijeTvrtka.OIB & " "
                        cmd_line &= "-softwareid  " & eRacunBaza.eSoftwareID & " "
                        cmd_line &= "-filename  """ & kOpcijeLokalno.RadniDirektorij & "\invoice.xml"" "
                        cmd_line &= "-outputdir """ & kOpcijeLokalno.RadniDirektorij & """ "

                        .WindowStyle = ProcessWindowStyle.Hidden
                        .Arguments = cmd_line
                        .FileName = eRacunBaza.zendaLorExePath
                        ' Shell execution with a hidden window; no output is redirected, so the
                        ' reply file is the only result read.
                        .UseShellExecute = True
                        pProcess.Start()
                        ' Polls HasExited, which blocks the caller until the sender finishes, so
                        ' response.xml is read only when complete. The exit code is not checked.
                        Do
                        Loop Until pProcess.HasExited

                    End With
                End If

                ' Whether this file exists is the only test of whether the sender produced a
                ' reply.
                If System.IO.File.Exists(kOpcijeLokalno.RadniDirektorij & "\response.xml") Then
                    strUpozorenje = "Došlo je do greške kod čitanja odgovora dobivenog sa servera !"
                    xmlOdgovor = New XmlDocument
                    xmlOdgovor.Load(kOpcijeLokalno.RadniDirektorij & "\response.xml")
                    ' A non-empty Error text becomes the exception message shown to the user. A
                    ' missing Error element causes an exception that is also caught and shown with
                    ' the reading-error text.
                    If xmlOdgovor.ChildNodes(1)("Error").InnerText.Length <> 0 Then
                        Throw New Exception(xmlOdgovor.ChildNodes(1)("Error").InnerText)
                    Else
                        ' The server's Id and Date are stored with status 10. CDate parses the
                        ' reply date under the current culture.
                        _TrenutniElectronicID = xmlOdgovor.ChildNodes(1)("Id").InnerText
                        ' IDDokument goes through ToString and CInt. The row's RBR tells
                        ' DodajRedakRacun which row to mark as sent, and StariElectronicID selects
                        ' the record to replace.
                        Povrat = DodajRedakRacun(vrsta, RedakRacun("NAZIV_SENDER").ToString, RedakRacun("OIB_SENDER").ToString, RedakRacun("MAIL_SENDER").ToString, RedakRacun("NAZIV_PRIMATELJ").ToString, RedakRacun("OIB_PRIMATELJ").ToString, RedakRacun("MAIL_PRIMATELJ").ToString, RedakRacun("BROJ_RACUNA").ToString, RedakRacun("DATUM_RACUNA").ToString, RedakRacun("VRIJEME_RACUNA").ToString, RedakRacun("FULL_FILE_NAME").ToString, CInt(RedakRacun("IDDokument").ToString), _TrenutniElectronicID, 10, CDate(xmlOdgovor.ChildNodes(1)("Date").InnerText), CInt(RedakRacun("RBR")), RedakRacun("Privitci").ToString, RedakRacun("StariElectronicID").ToString)
                    End If
                Else
                    Throw New Exception("Server nije odgovorio !")
                End If
            End If

        Catch ex As Exception
            MsgBox(strUpozorenje & vbNewLine & "Opis greške :" & ex.Message)
        End Try
        Return Povrat
    End Function
    ''' <summary>
    ''' Same flow as SaljiXMLInvoice, but the fields arrive as arguments. rbrRedak must equal the
    ''' RBR of a row in TablicaDokumenti, or no row is marked as sent.
    ''' </summary>
    Public Function SaljiGeneralDokument(ByVal NAZIV_SENDER As String, ByVal OIB_SENDER As String, ByVal MAIL_SENDER As String, _
ByVal NAZIV_PRIMATELJ As String, ByVal OIB_PRIMATELJ As String, ByVal MAIL_PRIMATELJ As String, _
ByVal BROJ_RACUNA As String, ByVal DATUM_RACUNA As String, ByVal VRIJEME_RACUNA As String, _
ByVal FULL_FILE_NAME As String, ByVal _Privitci As String, ByVal IDDokument As Integer, ByVal rbrRedak As Integer, ByVal vrsta As Integer, ByVal strStariElectronicID As String, ByRef strXml As String) As Boolean


        strXml = String.Empty
        Dim Povrat As Boolean
        Dim strUpozorenje As String = "Došlo je do greške kod slanja dokumenta !"
        _TrenutniElectronicID = String.Empty
        Try
            Dim obj_ERacunGeneralDokument As New ERacunGeneralDokument
            strXml = obj_ERacunGeneralDokument.DajXmlGeneralDocument(NAZIV_SENDER, OIB_SENDER, MAIL_SENDER, _
             NAZIV_PRIMATELJ, OIB_PRIMATELJ, MAIL_PRIMATELJ, BROJ_RACUNA, DATUM_RACUNA, VRIJEME_RACUNA, _
             FULL_FILE_NAME, _Privitci)
            obj_ERacunGeneralDokument = Nothing
            If strXml.Length > 0 Then
                ' An earlier reply is removed first, so only this send's response.xml is read.
                eRacunBaza.OcistiEDirektorij()
                If NapraviXmlRacun(strXml, kOpcijeLokalno.RadniDirektorij & "\invoice.xml") = True Then
                    Dim pProcess As New Process
                    With pProcess.StartInfo
                        Dim cmd_line As String = "-method send "
                        cmd_line &= "-id " & eRacunBaza.eUserName & " "
                        cmd_line &= "-pass " & eRacunBaza.ePassword & " "
                        ' Here the sender OIB argument is passed to the sender, while
                        ' SaljiXMLInvoice uses the company OIB.
                        cmd_line &= "-oib " & OIB_SENDER & " "
                        cmd_line &= "-softwareid  " & eRacunBaza.eSoftwareID & " "
                        cmd_line &= "-filename  """ & kOpcijeLokalno.RadniDirektorij & "\invoice.xml"" "
                        cmd_line &= "-outputdir """ & kOpcijeLokalno.RadniDirektorij & """ "

                        .WindowStyle = ProcessWindowStyle.Hidden
                        .Arguments = cmd_line
                        .FileName = eRacunBaza.zendaLorExePath
                        .UseShellExecute = True
                        pProcess.Start()
                        Do
                        Loop Until pProcess.HasExited

                    End With
                End If

                If System.IO.File.Exists(kOpcijeLokalno.RadniDirektorij & "\response.xml") Then
                    strUpozorenje = "Došlo je do greške kod čitanja odgovora dobivenog sa servera !"
                    xmlOdgovor = New XmlDocument
                    xmlOdgovor.Load(kOpcijeLokalno.RadniDirektorij & "\response.xml")
                    If xmlOdgovor.ChildNodes(1)("Error").InnerText.Length <> 0 Then
                        Throw New Exception(xmlOdgovor.ChildNodes(1)("Error").InnerText)
                    Else
                        _TrenutniElectronicID = xmlOdgovor.ChildNodes(1)("Id").InnerText
                        ' Passes the caller's fields straight through, with status 10 and the
                        ' reply date parsed by CDate.
                        Povrat = DodajRedakRacun(vrsta, NAZIV_SENDER, OIB_SENDER, MAIL_SENDER, NAZIV_PRIMATELJ, OIB_PRIMATELJ, MAIL_PRIMATELJ, BROJ_RACUNA, DATUM_RACUNA, VRIJEME_RACUNA, FULL_FILE_NAME, IDDokument, _TrenutniElectronicID, 10, CDate(xmlOdgovor.ChildNodes(1)("Date").InnerText), rbrRedak, _Privitci, strStariElectronicID)
                    End If
                Else
                    Throw New Exception("Server nije odgovorio !")
                End If
            End If

        Catch ex As Exception
            MsgBox(strUpozorenje & vbNewLine & "Opis greške :" & ex.Message)
        End Try
        Return Povrat
    End Function
    ''' <summary>
    ''' Deletes the old record if one is named, inserts the new one, updates the ZendaLor object's
    ''' table and sets POSLANO, all inside one SQLite transaction. It returns True only when the
    ''' insert yields a row id.
    ''' </summary>
    Private Function DodajRedakRacun(ByVal Vrsta As Integer, ByVal NAZIV_SENDER As String, ByVal OIB_SENDER As String, ByVal MAIL_SENDER As String, ByVal NAZIV_PRIMATELJ As String, ByVal OIB_PRIMATELJ As String, ByVal MAIL_PRIMATELJ As String, ByVal BROJ_RACUNA As String, ByVal DATUM_RACUNA As String, ByVal VRIJEME_RACUNA As String, ByVal FULL_FILE_NAME As String, ByVal ID_Referenca_Dokument As Integer, ByVal ElectronicID As String, ByVal StatusDokument As Integer, ByVal DatumObrade As Date, ByVal rbrRedak As Integer, ByVal _privitci As String, Optional ByVal strStariElectronicID As String = "") As Boolean
        Dim Povrat As Boolean
        Using cn As New SQLiteConnection(ConnString)
            Dim strSql As String
            Dim sqlTrans As SQLiteTransaction = Nothing
            Try
                cn.Open()
                strSql = ""
                Dim comm_write_Dokument As SQLiteCommand
                ' One command serves both statements. Parameters are cleared after the delete so
                ' the insert doesn't inherit @StariElectronicID.
                comm_write_Dokument = New SQLiteCommand(strSql, cn)
                sqlTrans = cn.BeginTransaction
                ' The optional default is an empty string, and a DBNull column turned into text by
                ' ToString is also empty, so Length is safe here.
                If strStariElectronicID.Length > 0 Then

                    strSql = "DELETE FROM ZendaLor  WHERE ElectronicID = @StariElectronicID"
                    comm_write_Dokument.CommandText = strSql
                    comm_write_Dokument.Parameters.AddWithValue("@StariElectronicID", strStariElectronicID)
                    comm_write_Dokument.ExecuteNonQuery()
                    comm_write_Dokument.Parameters.Clear()

                End If


                ' Two statements in one command. ExecuteScalar returns the first column of the
                ' first result row, which is the rowid of the new record.
                strSql = "INSERT INTO ZendaLor (IDDokument, VrstaDokumenta, NazivSender, OIBSender, MailSender, NazivPrimatelj, OIBPrimatelj, MailPrimatelj, BrojDokumenta, DatumDokumenta, FileName, ElectronicID, StatusDokumenta, DatumObrade, Privitci) " & _
    "VALUES (@IDDokument, @VrstaDokumenta, @NazivSender, @OIBSender, @MailSender, @NazivPrimatelj, @OIBPrimatelj, @MailPrimatelj, @BrojDokumenta, @DatumDokumenta, @FileName, @ElectronicID, @StatusDokumenta, @DatumObrade,@Privitci);SELECT last_insert_rowid()"
                comm_write_Dokument.CommandText = strSql
                With comm_write_Dokument.Parameters
                    .AddWithValue("@IDDokument", ID_Referenca_Dokument)
                    .AddWithValue("@VrstaDokumenta", Vrsta)
                    .AddWithValue("@NazivSender", NAZIV_SENDER)
                    .AddWithValue("@OIBSender", OIB_SENDER)
                    .AddWithValue("@MailSender", MAIL_SENDER)
                    .AddWithValue("@NazivPrimatelj", NAZIV_PRIMATELJ)
                    .AddWithValue("@OIBPrimatelj", OIB_PRIMATELJ)
                    .AddWithValue("@MailPrimatelj", MAIL_PRIMATELJ)
                    .AddWithValue("@BrojDokumenta", BROJ_RACUNA)
                    ' Date and time strings are joined with a space and parsed by CDate under the
                    ' current culture. A parse failure throws and rolls the transaction back.
                    .AddWithValue("@DatumDokumenta", CDate(DATUM_RACUNA & " " & VRIJEME_RACUNA))
                    ' Only the file name is stored; for example, dir\R-1.xml becomes R-1.xml.
                    .AddWithValue("@FileName", IO.Path.GetFileName(FULL_FILE_NAME))
                    .AddWithValue("@ElectronicID", ElectronicID)
                    .AddWithValue("@StatusDokumenta", StatusDokument)
                    .AddWithValue("@DatumObrade", DatumObrade)
                    .AddWithValue("@Privitci", _privitci)

                End With

                Dim id_ As Object
                id_ = comm_write_Dokument.ExecuteScalar()
                If Not id_ Is Nothing AndAlso Not id_.Equals(DBNull.Value) Then
                    Dim rows_zendaLor As DataRow()
                    If eRacunBaza IsNot Nothing Then
                        ' A row that still carries the old ID is updated in place; otherwise a new
                        ' row is built and added.
                        rows_zendaLor = eRacunBaza.TablicaDokumenti.Select("ElectronicID = '" & strStariElectronicID & "'")
                        Dim row_zendaLor As DataRow
                        If rows_zendaLor.Length > 0 Then
                            row_zendaLor = rows_zendaLor(0)
                        Else
                            row_zendaLor = eRacunBaza.TablicaDokumenti.NewRow
                        End If

                        row_zendaLor.Item("ID") = id_
                        row_zendaLor.Item("IDDokument") = ID_Referenca_Dokument
                        row_zendaLor.Item("VrstaDokumenta") = Vrsta
                        row_zendaLor.Item("StatusDokumenta") = StatusDokument
                        row_zendaLor.Item("DatumObrade") = DatumObrade
                        row_zendaLor.Item("NAZIV_SENDER") = NAZIV_SENDER
                        row_zendaLor.Item("OIB_SENDER") = OIB_SENDER
                        row_zendaLor.Item("MAIL_SENDER") = MAIL_SENDER
                        row_zendaLor.Item("NAZIV_PRIMATELJ") = NAZIV_PRIMATELJ
                        row_zendaLor.Item("OIB_PRIMATELJ") = OIB_PRIMATELJ
                        row_zendaLor.Item("MAIL_PRIMATELJ") = MAIL_PRIMATELJ
                        row_zendaLor.Item("BROJ_RACUNA") = BROJ_RACUNA
                        row_zendaLor.Item("DATUM_RACUNA") = DATUM_RACUNA
                        row_zendaLor.Item("VRIJEME_RACUNA") = VRIJEME_RACUNA
                        row_zendaLor.Item("FILE_NAME") = IO.Path.GetFileName(FULL_FILE_NAME)
                        row_zendaLor.Item("ElectronicID") = ElectronicID
                        row_zendaLor.Item("DatumDokumenta") = CDate(DATUM_RACUNA & " " & VRIJEME_RACUNA)
                        If rows_zendaLor.Length > 0 Then
                            ' Marks the updated row as unchanged, so it doesn't appear as a
                            ' pending edit in the ZendaLor table.
                            row_zendaLor.AcceptChanges()
                        Else
                            eRacunBaza.TablicaDokumenti.Rows.Add(row_zendaLor)
                        End If

                    End If
                    'Vrati broj 1 pošto oznaće da je došlo do promjene
                    rows_zendaLor = _TablicaDokumenti.Select("RBR = " & rbrRedak.ToString)
                    ' Only an exact single match on RBR is marked. With no match or several
                    ' matches, POSLANO stays as it was.
                    If rows_zendaLor.Length = 1 Then
                        rows_zendaLor(0)("POSLANO") = 1
                    End If

                    Povrat = True
                Else
                    Povrat = False
                End If


                ' The commit also runs when no row id came back; Povrat is then False.
                sqlTrans.Commit()
            Catch ex As Exception
                ' The transaction is Nothing if opening the connection failed, so there is nothing
                ' to roll back.
                If sqlTrans IsNot Nothing Then
                    sqlTrans.Rollback()
                End If

                MsgBox(ex.Message)
                Povrat = False
            Finally
                cn.Close()
            End Try
        End Using
        Return Povrat
    End Function
    ''' <summary>
    ''' Replaces any existing file at file_path with strxml. Returns False after showing the error
    ''' when the file can't be written.
    ''' </summary>
    Private Function NapraviXmlRacun(ByVal strxml As String, ByVal file_path As String) As Boolean
        Dim lResult As Boolean = True
        Try
            If System.IO.File.Exists(file_path) Then
                System.IO.File.Delete(file_path)
            End If
            ' StreamWriter writes UTF-8 without a byte order mark by default. Closing it also
            ' closes the FileStream.
            Dim fs As FileStream = File.Open(file_path, FileMode.Create, FileAccess.Write)
            Dim sw As New StreamWriter(fs)
            sw.Write(strxml)
            sw.Close()



        Catch ex As Exception
            MsgBox(ex.Message)
            lResult = False
        End Try
        Return lResult
    End Function
    ''' <summary>
    ''' Fills reference and delivery fields of loaded documents of the given type from
    ''' ZendaLorDodatno. It does nothing when no documents are loaded.
    ''' </summary>
    Public Sub PopuniDodatno(ByVal m_vrsta_racuna As Integer)
        ' With no table or no rows there is nothing to match, so the database isn't opened.
        If _TablicaDokumenti IsNot Nothing AndAlso _TablicaDokumenti.Rows.Count > 0 Then
            Dim SqlIn As String
            Dim _Redci As DataRow() = _TablicaDokumenti.Select

            ' The IN list is built from the IDDokument of every loaded row, whatever its Vrsta.
            SqlIn = DajDataRowsSqlIn(_Redci, "IDDokument")

            Using cn As New SQLiteConnection(ConnString)
                Dim dbComm As SQLiteCommand
                Dim FieldName As String
                Try
                    cn.Open()
                    ' The query keeps only ZendaLorDodatno rows of the requested document type
                    ' among the listed IDs.
                    dbComm = New SQLiteCommand("SELECT IDDokument, RefNarudzbenica, RefOtpremnica, RefPonuda, RefUgovor, RefPrimka, RefProjekt, RefKupac, RefDatum, SifraFina, DeliveryID, DeliveryCity, DeliveryAdress FROM ZendaLorDodatno WHERE IDDokument IN " & SqlIn & " AND VrstaDokument=" & m_vrsta_racuna.ToString, cn)
                    ' CloseConnection closes cn as soon as the reader is closed.
                    Dim _Reader As SQLiteDataReader = dbComm.ExecuteReader(CommandBehavior.CloseConnection)
                    While _Reader.Read

                        ' A reader row updates a document only when exactly one loaded row has
                        ' that IDDokument and the requested Vrsta. Duplicates are left untouched.
                        _Redci = _TablicaDokumenti.Select("IDDokument = " & _Reader("IDDokument").ToString & " AND Vrsta = " & m_vrsta_racuna.ToString)
                        If _Redci.Length = 1 Then
                            ' Column 0 is IDDokument and is skipped. The other columns are copied
                            ' by name, so ZendaLorDodatno column names must match those in
                            ' Dokumenti exactly. DBNull values overwrite what the row held.
                            For C As Integer = 1 To _Reader.FieldCount - 1
                                FieldName = _Reader.GetName(C)
                                If _TablicaDokumenti.Columns.Contains(FieldName) Then
                                    _Redci(0)(FieldName) = _Reader(C)
                                End If

                            Next
                        End If

                    End While
                    ' Closing the reader also closes the connection because of CloseConnection.
                    _Reader.Close()
                Catch ex As Exception
                    ' Any failure stops the copy partway; rows updated before the error keep their
                    ' new values.
                    MsgBox("Došlo je do greške kod popunjavanja posdataka !" & vbNewLine & "Opis greške : " & ex.Message)
                Finally
                    cn.Close()
                End Try
            End Using
        End If
    End Sub
End Class
