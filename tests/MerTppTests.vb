Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports Xunit

''' <summary>
''' Open-banking payments (jobs 11-18) through MerTppApi and its helpers, against the payment
''' service stand-in on a free loopback port, with a bank of two company accounts.
''' </summary>
Public Class MerTppTests
    Implements IDisposable

    ''' <summary>
    ''' RacunA and RacunB both carry ownerOib 12345678903, the same OIB as the only bank user, so
    ''' that user can pay from and read either account. Job13 relies on the accounts coming back in
    ''' the order A then B.
    ''' </summary>
    Private Const RacunA As String = "HR1723600001101234565" ' balance 100
    Private Const RacunB As String = "HR2124020061100123456" ' balance 1000
    ''' <summary>
    ''' Nalog puts this IBAN in as the creditor of every order. Job16 also gives it to partner 1, so
    ''' the first supplier's payments go to the same account.
    ''' </summary>
    Private Const Dobavljac As String = "HR1210010051863000160"
    ''' <summary>
    ''' xUnit builds a new instance for each test, so every test gets its own folder, database, bank
    ''' file and service.
    ''' </summary>
    Private ReadOnly Baza As New TestBaza
    Private ReadOnly Servis As MerTppServis.Servis
    Private ReadOnly Api As MerTppApi

    ''' <summary>
    ''' The order of steps matters: the port must be known before the bank file and service are set
    ''' up. The URL and credentials must be in OpcijeTvrtka before MerTppApi is built from those
    ''' options.
    ''' </summary>
    Public Sub New()
        ' Binding port 0 lets the operating system pick a free loopback port. The listener is
        ' stopped at once so the service can bind that port itself.
        Dim slusac As New TcpListener(IPAddress.Loopback, 0)
        slusac.Start()
        Dim port As Integer = CType(slusac.LocalEndpoint, IPEndPoint).Port
        slusac.Stop()
        Dim banka As String = Path.Combine(Baza.Folder, "banka.json")
        ' The doubled braces in the interpolated parts become literal braces. The keys are
        ' unquoted and the strings use single quotes.
        File.WriteAllText(banka, "{users: [{userName: 'tvrtka', password: 'tajna', oib: '12345678903'}], accounts: [" &
            $"{{iban: '{RacunA}', currency: 'EUR', bankName: 'Prva banka', ownerOib: '12345678903', balance: 100}}," &
            $"{{iban: '{RacunB}', currency: 'EUR', bankName: 'Druga banka', ownerOib: '12345678903', balance: 1000}}]}}")
        Servis = New MerTppServis.Servis(port, banka)
        Servis.Start()
        ' Every call the library makes goes to the local service on the chosen port, not to a
        ' remote address.
        Baza.OpcijeTvrtka.MerTpp_ProductionUrl = $"http://127.0.0.1:{port}/api/v1/"
        Baza.OpcijeTvrtka.MerTpp_UserName = "tvrtka"
        Baza.OpcijeTvrtka.MerTpp_Password = "tajna"
        Api = New MerTppApi(Baza.OpcijeTvrtka)
    End Sub

    ''' <summary>
    ''' Stopping the service releases the port before the next test starts its own service.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Servis.Stop()
    End Sub

    ''' <summary>
    ''' Nalog builds a EUR order from the given account to Dobavljac. The erpId becomes
    ''' merERPPaymentId, which lets later calls find the payment by ERP id when merPaymentId is
    ''' Nothing. The amount goes through unchanged, so Job11 can send -5.
    ''' </summary>
    Private Shared Function Nalog(racun As String, iznos As Decimal, erpId As String) As Payment
        Return New Payment With {.merERPPaymentId = erpId, .debtorAccount = New PartnerAccount With {.iban = racun, .currency = "EUR"},
            .instructedAmount = New MERAmount With {.currency = "EUR", .amount = iznos},
            .creditorAccount = New PartnerAccount With {.iban = Dobavljac}, .creditorName = "Dobavljač d.o.o."}
    End Function

    ''' <summary>The account holder opens a link the service gave (authorisation, consent).</summary>
    Private Shared Sub Otvori(url As String)
        ' A plain GET stands for the account holder opening the link. The body is thrown away, and
        ' an HTTP error status makes DownloadString throw, which fails the test.
        Using klijent As New WebClient
            klijent.DownloadString(url)
        End Using
    End Sub

    <Fact>
    Public Sub Job11_PaymentsPaymentAndBulkPayments()
        ' One basket holds two payments. The 30 payment is accepted as RCVD; the -5 payment is
        ' marked RJCT inside the same basket, and the basket call as a whole still succeeds.
        ' Results keep the order the payments were sent in.
        Dim kosara = Api.Payments(New List(Of Payment) From {Nalog(RacunA, 30D, "erp-1"), Nalog(RacunA, -5D, "erp-2")})
        Assert.Null(kosara.ErrorResponse)
        Assert.True(kosara.merBasketId > 0)
        Assert.Equal({"erp-1", "erp-2"}, kosara.basketPayments.Select(Function(p) p.merERPPaymentId))
        Assert.Equal({"RCVD", "RJCT"}, kosara.basketPayments.Select(Function(p) p.transactionStatus))
        ' One authorisation link serves the whole basket, and the first payment carries the same
        ' link.
        Assert.Equal(kosara.scaRedirect, kosara.basketPayments(0).scaRedirect)

        Dim jedan = Api.Payment(Nalog(RacunB, 10D, "erp-3")).payment
        Assert.Equal("RCVD", jedan.transactionStatus)
        Assert.Equal("erp-3", jedan.merERPPaymentId)
        Dim idovi = kosara.basketPayments.Select(Function(p) p.merPaymentId).Concat({jedan.merPaymentId})
        ' The three ids are counted after dropping empty ones. A count of 3 shows that every
        ' payment, including the rejected one, got its own distinct id.
        Assert.Equal(3, idovi.Where(Function(i) Not String.IsNullOrEmpty(i)).Distinct().Count())

        ' BulkPayments returns only a Boolean, so the payment is checked afterwards through its
        ' ERP id.
        Assert.True(Api.BulkPayments(New List(Of Payment) From {Nalog(RacunB, 20D, "erp-4")}))
        Assert.Equal("RCVD", Api.GetPaymentStatus(Nothing, "erp-4").transactionStatus)
    End Sub

    <Fact>
    Public Sub Job12_ListStatusDetailsAndCancel()
        ' Opening the first payment's link authorises it, so it becomes ACSC. The second payment
        ' is never authorised and stays RCVD.
        Dim placen = Api.Payment(Nalog(RacunA, 30D, "erp-1")).payment
        Otvori(placen.scaRedirect)
        Dim ceka = Api.Payment(Nalog(RacunA, 40D, "erp-2")).payment

        Assert.Equal({"ACSC", "RCVD"}, Api.GetPayments(Today, Today).payments.Select(Function(p) p.transactionStatus))
        ' A range that starts tomorrow leaves out both of today's payments.
        Assert.Empty(Api.GetPayments(Today.AddDays(1), Today.AddDays(5)).payments)
        Assert.Equal("erp-1", Api.GetPaymentStatus(placen.merPaymentId, Nothing).merERPPaymentId)
        Dim detalji = Api.GetPaymentDetails(Nothing, "erp-2")
        Assert.Equal("RCVD", detalji.transactionStatus)
        Assert.Equal(40D, detalji.payment.instructedAmount.amount)
        Assert.Equal(Dobavljac, detalji.payment.creditorAccount.iban)

        ' Cancelling a RCVD payment succeeds and turns it CANC. Cancelling the completed erp-1
        ' returns False and leaves it ACSC.
        Assert.True(Api.CancelPayment(ceka.merPaymentId, Nothing))
        Assert.Equal("CANC", Api.GetPaymentStatus(ceka.merPaymentId, Nothing).transactionStatus)
        Assert.False(Api.CancelPayment(Nothing, "erp-1"))
        Assert.Equal("ACSC", Api.GetPaymentStatus(Nothing, "erp-1").transactionStatus)
    End Sub

    <Fact>
    Public Sub Job13_AccountsTransactionsAndStatements()
        ' The consent for both accounts is opened before any account call. Job14 shows the consent
        ' stays 'received' until its link is opened.
        Otvori(Api.GetConsentURL(New List(Of String) From {RacunA, RacunB}).merConsentURL)
        Otvori(Api.Payment(Nalog(RacunA, 30D, "erp-1")).payment.scaRedirect)

        Dim racuni = Api.GetAccounts().accounts
        Assert.Equal({RacunA, RacunB}, racuni.Select(Function(r) r.iban))
        ' Worked numbers: RacunA is 100 − 30 = 70 after the authorised payment, while RacunB stays
        ' at 1000.
        Assert.Equal({70D, 1000D}, racuni.Select(Function(r) r.balances(0).balanceAmount.amount))

        ' Passing Nothing as the account returns one item for each account. The debit is booked on
        ' A as a negative amount, and B has nothing booked.
        Dim sve = Api.GetTransactions(Today, Today, Nothing).Items
        Assert.Equal({RacunA, RacunB}, sve.Select(Function(t) t.account.iban))
        Dim knjizenje = Assert.Single(sve(0).transactions.booked)
        Assert.Equal(-30D, knjizenje.transactionAmount.amount)
        Assert.Equal(Dobavljac, knjizenje.creditorAccount.iban)
        Assert.Empty(sve(1).transactions.booked)
        Assert.Equal(RacunB, Assert.Single(Api.GetTransactions(Today, Today, RacunB).Items).account.iban)

        ' The range starts three days back, yet only one statement comes back, for RacunA, and its
        ' fromDate is today.
        Dim izvod = Assert.Single(Api.GetBankStatements(Today.AddDays(-3), Today).items)
        Assert.Equal(RacunA, izvod.accounts(0).iban)
        Assert.Equal(Today, izvod.fromDate)
    End Sub

    <Fact>
    Public Sub Job14_ConsentUrlAndConsents()
        ' The URL returned is the consent's scaRedirect. Opening it moves the consent's status
        ' from received to valid.
        Dim url = Api.GetConsentURL(New List(Of String) From {RacunA, RacunB}).merConsentURL
        Dim suglasnost = Assert.Single(Api.GetConsents().Items)
        Assert.Equal(url, suglasnost.scaRedirect)
        Assert.Equal("received", suglasnost.consentStatus)
        Otvori(url)
        Assert.Equal("valid", Assert.Single(Api.GetConsents().Items).consentStatus)
    End Sub

    <Fact>
    Public Sub Job15_RefusalReachesErrorResponse()
        ' The optional strPassword overrides the configured password for this call only. When the
        ' service refuses, accounts stays Nothing and ErrorResponse is filled instead.
        Dim odgovor = Api.GetAccounts(strPassword:="kriva")
        Assert.Null(odgovor.accounts)
        Dim nl = Environment.NewLine
        ' ErrorString puts each label on its own line, followed by its value on the next line
        ' indented by ten spaces.
        Assert.Equal("Title :" & nl & "          Unauthorized" & nl & "Detail :" & nl & "          Unknown user name or password" & nl &
                     "Code :" & nl & "          UNAUTHORIZED", odgovor.ErrorResponse.ErrorString())
    End Sub

    <Fact>
    Public Sub Job16_PaySupplierInvoices()
        ' The trailing space keeps the prefix apart from the supplier number, giving for example
        ' 'Račun R-15'.
        Baza.OpcijeTvrtka.MerTpp_OpisPlacanja = "Račun "
        Baza.Izvrsi("INSERT INTO Valute (ID, Sifra) VALUES (1, 'EUR')")
        Baza.Izvrsi("INSERT INTO Partneri (ID, Naziv, IBAN) VALUES (1, 'Dobavljač A', @p0), (2, 'Dobavljač B', 'HR5524020061100999999')", Dobavljac)
        ' Invoice 7 has a model, a currency and a total of 100. Invoice 8 has no currency or model
        ' and a total of 500. Invoice 9 has no reference and no supplier number, and a total of
        ' 30.
        Baza.Izvrsi("INSERT INTO UFakture (ID, Broj, Datum, Partner, IDValuta, Model, PozivBroj, DobavljacBroj, Sveukupno) VALUES " &
                    "(7, 15, '2025-03-01', 1, 1, 'HR01', '15-2025', 'R-15', 100), (8, 16, '2025-03-02', 2, NULL, NULL, '16', 'R-16', 500), (9, 17, '2025-03-03', 2, NULL, NULL, NULL, NULL, 30)")
        ' An earlier instalment of 40 on invoice 7 has rbr 1, so 60 is left to pay and the next
        ' rbr is 2.
        Baza.Izvrsi("INSERT INTO UFakturePlacanje (IDUFakture, Datum, Iznos, rbr) VALUES (7, '2025-03-05', 40, 1)")

        ' The IDs go in as 8, 9, 7, but the rows below come back as 7, 8, 9.
        Dim init As New MerTppInitPayment(Baza.ConnString, {8, 9, 7}, "EUR", Baza.OpcijeTvrtka)
        Dim a = init.TablePayments.Rows(0), b = init.TablePayments.Rows(1), c = init.TablePayments.Rows(2)
        ' Worked example for invoice 7: PozivBroj joins the model and the reference with a space.
        ' Platiti is 100 − 40 = 60 and MaxRbrUplata is 1 + 1 = 2. Invoice 8 has no currency of its
        ' own but still shows EUR.
        Assert.Equal(New Object() {7, "Dobavljač A", Dobavljac, "HR01 15-2025", "EUR", 100D, 40D, 60D, 2, "Račun R-15"},
                     {a!ID, a!Partner, a!IBAN, a!PozivBroj, a!ValutaString, a!Sveukupno, a!Placeno, a!Platiti, a!MaxRbrUplata, a!Opis})
        Assert.Equal(New Object() {8, "16", "EUR", 0D, 500D, 1}, {b!ID, b!PozivBroj, b!ValutaString, b!Placeno, b!Platiti, b!MaxRbrUplata})
        ' No supplier number: the description is the configured text alone.
        Assert.Equal(New Object() {9, "", 30D, "Račun "}, {c!ID, c!PozivBroj, c!Platiti, c!Opis})

        ' A row with ID 3 is added for RacunA, and IDAccount points the selection at it.
        init.TableAccounts.Rows.Add(3, RacunA, "Prva banka", "EUR")
        init.IDAccount = 3
        Dim placanja As New List(Of Payment)
        For Each r As DataRow In init.TablePayments.Rows
            ' The row's GUID is sent as the ERP payment id, and each row's IBAN and description
            ' replace the ones Nalog set.
            Dim p = Nalog(RacunA, CDec(r!Platiti), CStr(r!GUID))
            p.creditorAccount.iban = CStr(r!IBAN)
            p.remittanceInformationUnstructured = CStr(r!Opis)
            placanja.Add(p)
        Next
        Otvori(Api.Payments(placanja).scaRedirect) ' 60 fits the balance of 100, 500 then does not, 30 does
        Dim statusi = Api.GetPayments(Today, Today).payments
        ' DodajPaymentBaza takes the statuses the service returned and writes them into the
        ' database.
        Assert.True(init.DodajPaymentBaza(statusi))

        ' EPlatiPayments gets one row per invoice, and the rejected 500 for invoice 8 is stored
        ' too.
        Assert.Equal("7:ACSC:60,8:RJCT:500,9:ACSC:30", Baza.Izvrsi("SELECT group_concat(IDDokument || ':' || transactionStatus || ':' || paymentAmount) FROM (SELECT * FROM EPlatiPayments ORDER BY IDDokument)"))
        ' Only accepted payments add an instalment. Invoice 7 gets rbr 2 for 60 with its
        ' merPaymentId, invoice 9 gets rbr 1 for 30, and invoice 8 gets none. The indexes 0 and 2
        ' rely on GetPayments listing the payments in creation order.
        Assert.Equal("7:40:1:,7:60:2:" & statusi(0).merPaymentId & ",9:30:1:" & statusi(2).merPaymentId, Baza.Izvrsi("SELECT group_concat(IDUFakture || ':' || Iznos || ':' || rbr || ':' || IFNULL(merPaymentId, '')) FROM (SELECT * FROM UFakturePlacanje ORDER BY ID)"))
        ' Invoices 7 (40 + 60 = 100) and 9 are marked paid with a date; invoice 8 is not.
        Assert.Equal("7:1:1,8:0:0,9:1:1", Baza.Izvrsi("SELECT group_concat(ID || ':' || Placeno || ':' || (PlacenoDatum IS NOT NULL)) FROM UFakture"))

        Dim ext As New MerTppApiExtension(Baza.ConnString, Baza.OpcijeTvrtka)
        ext.PopuniPayments()
        ' The statuses are sorted so the assertion does not depend on the order of the table's
        ' rows.
        Assert.Equal({"ACSC", "ACSC", "RJCT"}, ext.TablePayments.Rows.Cast(Of DataRow).Select(Function(r) CStr(r!transactionStatus)).OrderBy(Function(s) s))
    End Sub

    <Fact>
    Public Sub Job17_SpremiTransakcijeStoresMatchedOnes()
        ' A fresh KlasaGetTransakcije is swapped in so that rows can be added directly, with no
        ' call to the service.
        Dim ext As New MerTppApiExtension(Baza.ConnString, Baza.OpcijeTvrtka) With {.KlasaGetTransakcije = New EplatiGetTransactionsExtension}
        ' Each tuple is (VrstaDokument, DocumentId, amount, entryReference). Types 0, 2, 3 and 4
        ' land in UFakturePlacanje, FakturePlacanje, FaktureMaloPlacanje and AvansRacunPlacanje.
        ' E5 has DocumentId -1 and is stored nowhere.
        For Each t In {(0, 7, -60.5D, "E1"), (2, 8, 120D, "E2"), (3, 9, 15D, "E3"), (4, 10, -200D, "E4"), (0, -1, 5D, "E5")}
            Dim r = ext.KlasaGetTransakcije.Transactions.NewRow()
            r!VrstaDokument = t.Item1 : r!DocumentId = t.Item2 : r!transactionAmount = t.Item3 : r!entryReference = t.Item4 : r!Datum = Today
            ext.KlasaGetTransakcije.Transactions.Rows.Add(r)
        Next
        Assert.True(ext.SpremiTransakcije())
        Dim zapisi = Baza.Izvrsi("SELECT group_concat(z) FROM (" &
            "SELECT 'U' || IDUFakture || ':' || Iznos || ':' || rbr || ':' || entryReference AS z FROM UFakturePlacanje UNION ALL " &
            "SELECT 'F' || IDFakture || ':' || Iznos || ':' || rbr || ':' || entryReference FROM FakturePlacanje UNION ALL " &
            "SELECT 'M' || IDFakture || ':' || Iznos || ':' || rbr || ':' || entryReference FROM FaktureMaloPlacanje UNION ALL " &
            "SELECT 'A' || IDAvansRacun || ':' || Iznos || ':' || rbr || ':' || entryReference FROM AvansRacunPlacanje)")
        ' Amounts are stored without their sign: -60.5 becomes 60.5 and -200 becomes 200. Each
        ' document's first payment gets rbr 1.
        Assert.Equal("U7:60.5:1:E1,F8:120:1:E2,M9:15:1:E3,A10:200:1:E4", zapisi)
    End Sub

    <Fact>
    Public Sub Job18_TransactionFilterAndLists()
        Dim t As New EplatiGetTransactionsExtension
        ' The two names differ only in the quote, the % sign, the brackets, the asterisk and the
        ' trailing digit.
        For Each naziv In {"O'Neil 50% [hr]*", "O Neil 500 hr"}
            Dim r = t.Transactions.NewRow()
            r!partnerName = naziv
            t.Transactions.Rows.Add(r)
        Next
        Dim promjene = 0
        AddHandler t.FilterStringChanged, Sub() promjene += 1
        Dim pogled As New DataView(t.Transactions)
        ' Each pair gives the filter text and the number of rows expected. Quote, %, brackets and
        ' * must match literally, so '50%' finds only the first name and not '500'. Matching
        ' ignores case, and an empty filter shows both rows.
        For Each f In {("O'Neil", 1), ("50%", 1), ("[hr]*", 1), ("neil", 2), ("", 2), ("X", 0)}
            t.FilterString = f.Item1
            pogled.RowFilter = t.TranasakcijeFilterString()
            Assert.Equal(f.Item2, pogled.Count)
        Next
        ' The event fires once for each of the six assignments; each value here differs from the
        ' one before it.
        Assert.Equal(6, promjene)

        Dim lista = t.ListaFaktura
        lista.Add(1) : t.ListaAvans.Add(2)
        t.ClearLists()
        ' ClearLists empties the existing lists instead of replacing them, so a reference taken
        ' earlier still sees the cleared list.
        Assert.Same(lista, t.ListaFaktura)
        Assert.Empty(t.ListaFaktura) : Assert.Empty(t.ListaAvans)
    End Sub
End Class
