' Stand-in for the open-banking payment service that MerTppApi calls: a small bank on 127.0.0.1.
' It takes payment baskets, lets the account holder authorise them through their scaRedirect link,
' books them against the accounts of a bank file, and answers accounts, transactions, statements
' and consents from that bookkeeping. Payments, consents and bookings live in memory only.
' As a program: MerTppServis.exe <port> <bank.json>; the library's MerTpp_ProductionUrl is then
' http://127.0.0.1:<port>/api/v1/ (any path works: the last segment names the method).

Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Threading
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports evlaRo

''' <summary>The bank file: who may sign in, for which company, and the accounts.</summary>
Public Class Banka
    Public Property users As List(Of Korisnik)
    Public Property accounts As List(Of Racun)
End Class

Public Class Korisnik
    Public Property userName As String
    Public Property password As String
    Public Property oib As String
End Class

Public Class Racun
    Public Property iban As String
    Public Property currency As String
    Public Property bankName As String
    Public Property ownerOib As String
    Public Property balance As Decimal
    <JsonIgnore> Public ReadOnly Property Knjizenja As New List(Of AccountTransactionDetails)
End Class

Public Class Servis
    Private Class Nalog
        Public Oib As String
        Public Kosara As Integer
        Public Datum As Date
        Public Placanje As Payment
        Public Status As PaymentStatus
    End Class

    Private Class Suglasnost
        Public Oib As String
        Public Ibani As List(Of String)
        Public Consent As Consent
    End Class

    ''' <summary>A refusal: the HTTP status and the error body MerTppApi reads.</summary>
    Private Class Odbijanje
        Inherits Exception
        Public ReadOnly Status As Integer
        Public ReadOnly Greska As MerTppErrorResponse
        Public Sub New(status As Integer, code As String, title As String, detail As String)
            MyBase.New(detail)
            Me.Status = status
            Greska = New MerTppErrorResponse With {.type = "about:blank", .code = code, .title = title, .detail = detail}
        End Sub
    End Class

    Private ReadOnly Slusac As New HttpListener
    Private ReadOnly Adresa As String
    Private ReadOnly Banka As Banka
    Private ReadOnly Nalozi As New List(Of Nalog)
    Private ReadOnly Suglasnosti As New List(Of Suglasnost)
    Private Brojac As Integer
    Private ReadOnly Postavke As New JsonSerializerSettings With {.NullValueHandling = NullValueHandling.Ignore}

    Public Sub New(port As Integer, datotekaBanke As String)
        Adresa = "http://127.0.0.1:" & port & "/"
        Banka = JsonConvert.DeserializeObject(Of Banka)(File.ReadAllText(datotekaBanke))
        Slusac.Prefixes.Add(Adresa)
    End Sub

    Public Sub Start()
        Slusac.Start()
        Dim nit As New Thread(AddressOf Slusaj) With {.IsBackground = True}
        nit.Start()
    End Sub

    Public Sub [Stop]()
        Slusac.Close()
    End Sub

    Private Sub Slusaj()
        Do
            Dim ctx As HttpListenerContext
            Try
                ctx = Slusac.GetContext()
            Catch ex As Exception
                Return ' closed by Stop
            End Try
            Obradi(ctx)
        Loop
    End Sub

    Private Sub Obradi(ctx As HttpListenerContext)
        Dim status As Integer = 200
        Dim odgovor As Object
        Dim metoda As String = ctx.Request.Url.Segments.Last().Trim("/"c)
        Try
            If ctx.Request.HttpMethod = "GET" Then
                ' A GET authorises through Odobri with no user name or password checked, so
                ' opening a scaRedirect link is enough to book a basket or grant a consent. A real
                ' strong customer authentication step makes the account holder sign in and confirm
                ' first.
                odgovor = Odobri(ctx.Request.Url.Segments)
            Else
                odgovor = Odgovori(metoda, New StreamReader(ctx.Request.InputStream, Encoding.UTF8).ReadToEnd())
            End If
        Catch ex As Odbijanje
            status = ex.Status
            odgovor = ex.Greska
        Catch ex As Exception
            status = 500
            odgovor = New Odbijanje(500, "INTERNAL", "Internal error", ex.Message).Greska
        End Try
        Dim tekst As String = If(TypeOf odgovor Is String, CStr(odgovor), JsonConvert.SerializeObject(odgovor, Postavke))
        Dim bajtovi As Byte() = Encoding.UTF8.GetBytes(tekst)
        ctx.Response.StatusCode = status
        ctx.Response.ContentType = If(TypeOf odgovor Is String, "text/plain", "application/json") & "; charset=utf-8"
        ctx.Response.OutputStream.Write(bajtovi, 0, bajtovi.Length)
        ctx.Response.Close()
        Console.WriteLine($"{Now:HH:mm:ss} {ctx.Request.HttpMethod} {ctx.Request.Url.AbsolutePath} -> {status}")
    End Sub

    Private Function Odgovori(metoda As String, tijelo As String) As Object
        Dim prijava = JsonConvert.DeserializeObject(Of MerTppBaseRequest)(tijelo)
        Dim korisnik = Banka.users.FirstOrDefault(Function(k) k.userName = prijava.username AndAlso k.password = prijava.password)
        If korisnik Is Nothing Then Throw New Odbijanje(401, "UNAUTHORIZED", "Unauthorized", "Unknown user name or password")
        If korisnik.oib <> prijava.companyId Then Throw New Odbijanje(403, "FORBIDDEN", "Forbidden", "The user does not act for company " & prijava.companyId)
        Dim oib As String = korisnik.oib

        Select Case metoda
            Case "Payments", "bulkPayments"
                Return PrimiKosaru(oib, JsonConvert.DeserializeObject(Of MerTppPaymentRequest)(tijelo).payments)
            Case "getPayments"
                Dim z = JsonConvert.DeserializeObject(Of MerTppGetPaymentsRequest)(tijelo)
                Return Nalozi.Where(Function(n) n.Oib = oib AndAlso n.Datum.Date >= z.merDateFrom.Date AndAlso n.Datum.Date <= z.merDateTo.Date).Select(Function(n) n.Status).ToList()
            Case "getPaymentStatus"
                Return NadjiNalog(oib, tijelo).Status
            Case "getPaymentDetails"
                Dim n = NadjiNalog(oib, tijelo)
                Return New MerTppGetPaymentDetailsResponse With {.transactionStatus = n.Status.transactionStatus, .payment = n.Placanje, .scaRedirect = n.Status.scaRedirect}
            Case "deletePayment"
                Dim n = NadjiNalog(oib, tijelo)
                If n.Status.transactionStatus <> "RCVD" Then Throw New Odbijanje(409, "NOT_CANCELLABLE", "Conflict", "Payment " & n.Status.merPaymentId & " is " & n.Status.transactionStatus & " and can no longer be cancelled")
                n.Status.transactionStatus = "CANC"
                n.Status.merChangeTime = Now
                Return n.Status
            Case "getAccounts"
                Return SOdobrenjem(oib).Select(Function(r) New BankAccount With {.accountId = r.iban, .iban = r.iban, .currency = r.currency, .bankName = r.bankName,
                    .status = "enabled", .consentStatus = 1, .merChangeTime = Now, .balances = New List(Of Balance) From {Stanje(r)}}).ToList()
            Case "getTransactions"
                Dim z = JsonConvert.DeserializeObject(Of MerTppGetTransactionsRequest)(tijelo)
                Return SOdobrenjem(oib).Where(Function(r) z.ownerAccount Is Nothing OrElse Iban(z.ownerAccount.iban) = Iban(r.iban)).Select(Function(r) New AccountTransactionReport With {
                    .account = New PartnerAccount With {.iban = r.iban, .currency = r.currency},
                    .balances = New List(Of Balance) From {Stanje(r)},
                    .transactions = New AccountTransactionList With {.booked = r.Knjizenja.Where(Function(k) k.bookingDate >= z.merDateFrom.Date AndAlso k.bookingDate <= z.merDateTo.Date).ToList()}}).ToList()
            Case "getBankStatements"
                Return Izvodi(oib, JsonConvert.DeserializeObject(Of MerTppGetBankStatementsRequest)(tijelo))
            Case "getConsentURL"
                Return NovaSuglasnost(oib, JsonConvert.DeserializeObject(Of MerTppGetConsentUrlRequest)(tijelo))
            Case "getConsents"
                Return Suglasnosti.Where(Function(s) s.Oib = oib).Select(Function(s) s.Consent).ToList()
        End Select
        Throw New Odbijanje(404, "NOT_FOUND", "Not found", "Unknown method " & metoda)
    End Function

    ''' <summary>
    ''' Checks each payment of the basket: accepted ones wait for authorisation (RCVD) behind the
    ''' basket's scaRedirect link, refused ones are RJCT at once. A one-payment basket also carries
    ''' that payment's status at top level.
    ''' </summary>
    Private Function PrimiKosaru(oib As String, placanja As List(Of Payment)) As JObject
        Brojac += 1
        Dim veza As String = Adresa & "sca/" & Brojac
        Dim kosara As New MerTppGetBasketPaymentsResponse With {.merBasketId = Brojac, .merChangeTime = Now, .basketPayments = New List(Of PaymentStatus)}
        For Each p In If(placanja, New List(Of Payment))
            Dim razlog As String = Nothing
            Dim racun = NadjiRacun(p.debtorAccount?.iban)
            If racun Is Nothing OrElse racun.ownerOib <> oib Then
                razlog = "The debtor account is not an account of the company"
            ElseIf p.instructedAmount Is Nothing OrElse p.instructedAmount.amount <= 0 Then
                razlog = "The amount must be positive"
            ElseIf String.IsNullOrEmpty(p.creditorAccount?.iban) Then
                razlog = "No creditor IBAN"
            End If
            Brojac += 1
            Dim n As New Nalog With {.Oib = oib, .Kosara = kosara.merBasketId, .Datum = Now, .Placanje = p, .Status = New PaymentStatus With {
                .merPaymentId = "PMT-" & Brojac, .merERPPaymentId = p.merERPPaymentId, .merChangeTime = Now, .psuMessage = razlog,
                .transactionStatus = If(razlog Is Nothing, "RCVD", "RJCT"), .scaRedirect = If(razlog Is Nothing, veza, Nothing)}}
            Nalozi.Add(n)
            kosara.basketPayments.Add(n.Status)
        Next
        If kosara.basketPayments.Any(Function(s) s.scaRedirect IsNot Nothing) Then kosara.scaRedirect = veza
        Dim serializer = JsonSerializer.Create(Postavke)
        Dim json = JObject.FromObject(kosara, serializer)
        If kosara.basketPayments.Count = 1 Then json.Merge(JObject.FromObject(kosara.basketPayments(0), serializer))
        Return json
    End Function

    ''' <summary>
    ''' The account holder opens a link: /sca/&lt;basket&gt; books the basket's waiting payments
    ''' in order (ACSC, or RJCT when the balance does not cover one), /consent/&lt;id&gt; grants a
    ''' consent.
    ''' </summary>
    Private Function Odobri(dijelovi As String()) As String
        Dim vrsta = If(dijelovi.Length = 3, dijelovi(1).Trim("/"c), "")
        If vrsta = "sca" AndAlso Nalozi.Any(Function(n) n.Kosara.ToString() = dijelovi(2)) Then
            Dim cekaju = Nalozi.Where(Function(n) n.Kosara.ToString() = dijelovi(2) AndAlso n.Status.transactionStatus = "RCVD").ToList()
            For Each n In cekaju
                Dim r = NadjiRacun(n.Placanje.debtorAccount.iban)
                Dim iznos = n.Placanje.instructedAmount.amount
                If r.balance >= iznos Then
                    r.balance -= iznos
                    Brojac += 1
                    r.Knjizenja.Add(New AccountTransactionDetails With {.transactionId = "TRX-" & Brojac, .entryReference = "E2E-" & Brojac,
                        .endToEndId = n.Placanje.endToEndIdentification, .bookingDate = Today, .valueDate = Today,
                        .transactionAmount = New MERAmount With {.currency = r.currency, .amount = -iznos},
                        .creditorName = n.Placanje.creditorName, .creditorAccount = n.Placanje.creditorAccount,
                        .debtorName = n.Placanje.debtorName, .debtorAccount = New PartnerAccount With {.iban = r.iban, .currency = r.currency},
                        .remittanceInformationUnstructured = n.Placanje.remittanceInformationUnstructured,
                        .balanceAfterTransaction = Stanje(r), .merChangeTime = Now})
                    n.Status.transactionStatus = "ACSC"
                Else
                    n.Status.transactionStatus = "RJCT"
                    n.Status.psuMessage = "Insufficient funds"
                End If
                n.Status.merChangeTime = Now
            Next
            Return $"Basket {dijelovi(2)} authorised: {cekaju.Where(Function(n) n.Status.transactionStatus = "ACSC").Count()} booked, {cekaju.Where(Function(n) n.Status.transactionStatus = "RJCT").Count()} rejected."
        End If
        Dim s = Suglasnosti.FirstOrDefault(Function(x) vrsta = "consent" AndAlso x.Consent.merConsentId = "CNS-" & dijelovi(2))
        If s Is Nothing Then Throw New Odbijanje(404, "NOT_FOUND", "Not found", "No such link")
        s.Consent.consentStatus = "valid"
        s.Consent.consentStatusDesc = "Granted by the account holder"
        s.Consent.merChangeTime = Now
        Return "Consent " & s.Consent.merConsentId & " granted for " & String.Join(", ", s.Ibani) & "."
    End Function

    Private Function NovaSuglasnost(oib As String, z As MerTppGetConsentUrlRequest) As MerTppGetConsentUrlResponse
        Dim racuni = z.debtorAccount.Select(Function(a) NadjiRacun(a.iban)).ToList()
        If racuni.Count = 0 OrElse racuni.Any(Function(r) r Is Nothing OrElse r.ownerOib <> oib) Then
            Throw New Odbijanje(400, "ACCOUNT_UNKNOWN", "Bad request", "Every IBAN must be an account of the company")
        End If
        Brojac += 1
        Dim s As New Suglasnost With {.Oib = oib, .Ibani = racuni.Select(Function(r) r.iban).ToList(), .Consent = New Consent With {
            .merConsentId = "CNS-" & Brojac, .bankName = racuni(0).bankName, .merChangeTime = Now, .consentStatus = "received",
            .consentStatusDesc = "Waiting for the account holder", .validFrom = Today, .validThru = Today.AddDays(90), .frequency = 4,
            .scaRedirect = Adresa & "consent/" & Brojac}}
        Suglasnosti.Add(s)
        Return New MerTppGetConsentUrlResponse With {.merConsentURL = s.Consent.scaRedirect}
    End Function

    ''' <summary>One statement per account and day with bookings in the range, numbered by day.</summary>
    Private Function Izvodi(oib As String, z As MerTppGetBankStatementsRequest) As List(Of BankStatement)
        Dim lista As New List(Of BankStatement)
        For Each r In SOdobrenjem(oib)
            Dim dani = r.Knjizenja.Select(Function(k) k.bookingDate.Date).Distinct().OrderBy(Function(d) d).ToList()
            For Each dan In dani.Where(Function(d) d >= z.merDateFrom.Date AndAlso d <= z.merDateTo.Date)
                Dim broj = dani.IndexOf(dan) + 1
                lista.Add(New BankStatement With {.bankName = r.bankName, .format = If(z.merFormat, "camt.053"),
                    .messageIdentification = r.iban & "-" & dan.ToString("yyyyMMdd"), .identification = r.iban & "-" & broj,
                    .creationDatetime = Now, .elcSequenceNumber = broj, .lglSequenceNumber = broj, .fromDate = dan, .toDate = dan,
                    .accounts = New List(Of OwnerAccount) From {New OwnerAccount With {.iban = r.iban}}, .merChangeTime = Now})
            Next
        Next
        Return lista
    End Function

    Private Function NadjiNalog(oib As String, tijelo As String) As Nalog
        Dim z = JsonConvert.DeserializeObject(Of MerTppGetPaymentStatusRequest)(tijelo)
        Dim n = Nalozi.FirstOrDefault(Function(x) x.Oib = oib AndAlso
            ((Not String.IsNullOrEmpty(z.merPaymentId) AndAlso x.Status.merPaymentId = z.merPaymentId) OrElse
             (Not String.IsNullOrEmpty(z.merERPPaymentId) AndAlso x.Status.merERPPaymentId = z.merERPPaymentId)))
        If n Is Nothing Then Throw New Odbijanje(404, "PAYMENT_UNKNOWN", "Not found", "No such payment")
        Return n
    End Function

    ''' <summary>The company's accounts covered by a granted consent.</summary>
    Private Function SOdobrenjem(oib As String) As IEnumerable(Of Racun)
        Return Banka.accounts.Where(Function(r) r.ownerOib = oib AndAlso
            Suglasnosti.Any(Function(s) s.Oib = oib AndAlso s.Consent.consentStatus = "valid" AndAlso s.Ibani.Contains(r.iban)))
    End Function

    Private Function NadjiRacun(iban As String) As Racun
        Return Banka.accounts.FirstOrDefault(Function(r) Me.Iban(r.iban) = Me.Iban(iban))
    End Function

    Private Function Iban(tekst As String) As String
        Return (tekst & "").Replace(" ", "").ToUpperInvariant()
    End Function

    Private Function Stanje(r As Racun) As Balance
        Return New Balance With {.balanceType = "interimAvailable", .balanceAmount = New MERAmount With {.currency = r.currency, .amount = r.balance}}
    End Function
End Class

Module Program
    Sub Main(args As String())
        If args.Length < 2 Then
            Console.Error.WriteLine("Usage: MerTppServis.exe <port> <bank.json>")
            Environment.Exit(2)
        End If
        Dim stanica As New Servis(CInt(args(0)), args(1))
        stanica.Start()
        Console.WriteLine("Payment service stand-in on http://127.0.0.1:" & args(0) & "/api/v1/ (Ctrl+C stops)")
        Thread.Sleep(Timeout.Infinite)
    End Sub
End Module
