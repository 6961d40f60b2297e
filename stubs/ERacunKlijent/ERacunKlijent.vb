' Stands in for the external e-invoice client program that ZendaLor and ZendaLorSlanjeRacuna start,
' together with the exchange service behind it. It takes their command lines (-method send,
' receive or getstatus) and leaves its answer as XML files in -outputdir: response.xml,
' invoicearray.xml or data.xml. Its documents and users live in a store folder: the environment
' variable ERACUN_KLIJENT_SPREMISTE, or else the folder "spremiste" beside this exe. korisnici.txt
' there holds one user a line: user name, password and OIB, separated by spaces. Each sent
' document is kept as dokumenti\<ElectronicID>.xml with its sender, receiver, send time and status
' (30 sent, 40 once the receiver has downloaded it).
Imports System.Globalization
Imports System.IO

Module ERacunKlijent
    ReadOnly nsCac As XNamespace = "urn:oasis:names:specification:ubl:schema:xsd:CommonAggregateComponents-2"
    ReadOnly nsCbc As XNamespace = "urn:oasis:names:specification:ubl:schema:xsd:CommonBasicComponents-2"

    Function Main(args As String()) As Integer
        Dim a As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For i = 0 To args.Length - 1
            If args(i).StartsWith("-") Then a(args(i).Substring(1)) = If(i + 1 < args.Length AndAlso Not args(i + 1).StartsWith("-"), args(i + 1), "")
        Next
        Dim arg = Function(k As String) If(a.ContainsKey(k), a(k), "")
        ' The Windows client takes "\" in its paths.
        Dim izlaz As String = arg("outputdir").Replace("\"c, Path.DirectorySeparatorChar)
        Dim spremiste As String = If(Environment.GetEnvironmentVariable("ERACUN_KLIJENT_SPREMISTE"), Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "spremiste"))
        Dim mapa As String = Path.Combine(spremiste, "dokumenti")
        Try
            Directory.CreateDirectory(mapa)
            Dim korisnici As String = Path.Combine(spremiste, "korisnici.txt")
            Dim oib As String = arg("oib")
            Dim korisnik As String() = {arg("id"), arg("pass"), oib}
            If Not File.Exists(korisnici) OrElse Not File.ReadLines(korisnici).Any(Function(l) l.Split({" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries).SequenceEqual(korisnik)) Then
                Throw New Exception("Neispravno korisničko ime, lozinka ili OIB.")
            End If
            Dim dokumenti = Directory.GetFiles(mapa, "*.xml").Select(Function(f) XElement.Load(f)).OrderBy(Function(d) CLng(d.@ID)).ToList
            Dim uRasponu = Function(d As XElement) As Boolean
                               Dim poslano As Date = Date.Parse(d.@Poslano, CultureInfo.InvariantCulture)
                               Return poslano >= Date.Parse(arg("startdate"), CultureInfo.InvariantCulture) AndAlso poslano <= Date.Parse(arg("enddate"), CultureInfo.InvariantCulture)
                           End Function
            Select Case arg("method").ToLowerInvariant
                Case "send"
                    Dim dokument As XElement = XElement.Load(arg("filename").Replace("\"c, Path.DirectorySeparatorChar))
                    Dim primatelj As String = If(dokument.Element("Header")?.Element("Recipient")?.Element(nsCbc + "CompanyID"), dokument.Descendants(nsCac + "ReceiverParty").Descendants(nsCbc + "CompanyID").FirstOrDefault)?.Value
                    If String.IsNullOrWhiteSpace(primatelj) Then Throw New Exception("Dokument ne navodi OIB primatelja.")
                    Dim id As Long = dokumenti.Select(Function(d) CLng(d.@ID)).DefaultIfEmpty(0).Max + 1
                    Dim sada As Date = Now
                    Dim zapis = <Dokument ID=<%= id %> Posiljatelj=<%= oib %> Primatelj=<%= primatelj.Trim %> Poslano=<%= sada.ToString("s") %> Status="30"><%= dokument %></Dokument>
                    zapis.Save(Path.Combine(mapa, id & ".xml"))
                    Odgovor(izlaz, "", id.ToString, sada.ToString("yyyy-MM-dd HH:mm:ss"))
                Case "receive"
                    Dim primljeni = dokumenti.Where(Function(d) d.@Primatelj = oib AndAlso uRasponu(d)).ToList
                    Spremi(<ArrayOfInvoices><%= From d In primljeni Select Isporuka(d) %></ArrayOfInvoices>, Path.Combine(izlaz, "invoicearray.xml"))
                    For Each d In primljeni
                        d.@Status = "40"
                        d.Save(Path.Combine(mapa, d.@ID & ".xml"))
                    Next
                Case "getstatus"
                    Spremi(<ArrayOfMerRacunStatus>
                               <%= From d In dokumenti Where d.@Posiljatelj = oib AndAlso uRasponu(d) Select <MerRacunStatus><ID><%= d.@ID %></ID><Status><%= d.@Status %></Status></MerRacunStatus> %>
                           </ArrayOfMerRacunStatus>, Path.Combine(izlaz, "data.xml"))
                Case Else
                    Throw New Exception("Nepoznata metoda: " & arg("method"))
            End Select
            Return 0
        Catch ex As Exception
            Odgovor(izlaz, "{"""":{""Value"":"""",""Messages"":[""" & ex.Message & """]}}", "", "")
            Return 1
        End Try
    End Function

    ''' <summary>
    ''' A stored document as the receiver gets it: an invoice as OutgoingInvoicesData with its
    ''' ElectronicID in front, a general document as OutgoingDocumentsData with a Receipt. The
    ''' namespace declarations of the sent root go along.
    ''' </summary>
    Function Isporuka(zapis As XElement) As XElement
        Dim poslani As XElement = zapis.Elements.First
        If poslani.Name = "OutgoingInvoice" Then
            Return <OutgoingInvoicesData><OutgoingInvoice><%= poslani.Attributes %><ElectronicID><%= zapis.@ID %></ElectronicID><%= poslani.Elements %></OutgoingInvoice></OutgoingInvoicesData>
        End If
        Return <OutgoingDocumentsData><%= poslani.Attributes %><Receipt><ElectronicID><%= zapis.@ID %></ElectronicID></Receipt><%= poslani.Elements %></OutgoingDocumentsData>
    End Function

    Sub Odgovor(izlaz As String, greska As String, id As String, datum As String)
        Spremi(<Response><Error><%= greska %></Error><Id><%= id %></Id><Date><%= datum %></Date></Response>, Path.Combine(izlaz, "response.xml"))
    End Sub

    Sub Spremi(korijen As XElement, datoteka As String)
        Call New XDocument(New XDeclaration("1.0", "utf-8", Nothing), korijen).Save(datoteka)
    End Sub
End Module
