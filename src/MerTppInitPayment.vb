' Loads chosen supplier invoices into an in-memory payments table and records the outcome of the
' electronic payments made for them in SQLite. The constructor builds the table schemas and then
' fills TablePayments, giving each row the amount still owed and a fresh GUID. Later,
' DodajPaymentBaza matches each PaymentStatus to a row through that GUID, carried in
' merERPPaymentId. It writes everything in one transaction, and IDAccount must first be set to an
' ID present in TableAccounts.
Imports System.Data.SQLite
Imports Tipovi
Imports Newtonsoft.Json


Public Class MerTppInitPayment
    Public Property ConnString As String
    Public Property TablePayments As DataTable
    Public Property TableAccounts As DataTable
    Public Property IDAccount As Integer = -1
    Public Property OsnovnaValuta As String
    Public Property DatumIsplate As Date
    ''' <summary>
    ''' Company options are stored before InitializeTables runs, because the table setup reads the
    ''' default payment description from them.
    ''' </summary>
    Public Sub New(m_conn_string As String, _IdUFaktura As Integer(), _osnovna_valuta_sifra As String, _opcijeTvrtka As Tipovi.OpcijeTvrtka)

        ConnString = m_conn_string
        OsnovnaValuta = _osnovna_valuta_sifra
        DatumIsplate = Now
        kOpcijeTvrtka = _opcijeTvrtka
        InitializeTables()

        PopuniUFakture(_IdUFaktura)

    End Sub
    Public Sub InitializeTables()
        'Ziro 
        TableAccounts = New DataTable("Accounts")
        With TableAccounts.Columns
            .Add("ID", GetType(Integer))
            .Add("IBAN", GetType(String))
            .Add("Banka", GetType(String))
            .Add("ValutaString", GetType(String))
            ' Computed label: a null part makes its concatenation null, so ISNULL drops it; IBAN
            ' X, currency EUR and no bank gives "X (EUR)".
            .Add("Generirano", GetType(String), "IBAN + ISNULL(' (' + ValutaString + ')', '') + ISNULL(' - ' + Banka, '')")
        End With
        TablePayments = New DataTable("Payments")

        With TablePayments.Columns
            .Add("ID", GetType(Integer))
            .Add("Broj", GetType(Integer))
            .Add("Datum", GetType(Date))
            .Add("Partner", GetType(String))
            .Add("IBAN", GetType(String))
            .Add("PozivBroj", GetType(String))
            .Add("ValutaString", GetType(String))
            .Add("Sveukupno", GetType(Decimal))
            .Add("Placeno", GetType(Decimal))
            .Add("DobavljacBroj", GetType(String))
            .Add("MaxRbrUplata", GetType(Integer)) 'da bi se tu zapisao iduci rbr
            .Add("Platiti", GetType(Decimal))
            .Add("GUID", GetType(String))
            'opis
            .Add("Opis", GetType(String))
            'default vrijednost
            If Not String.IsNullOrEmpty(kOpcijeTvrtka.MerTpp_OpisPlacanja) Then
                ' The default only covers rows made by NewRow; rows loaded from the database get
                ' their Opis from DajOpis instead.
                .Item("Opis").DefaultValue = kOpcijeTvrtka.MerTpp_OpisPlacanja
            End If
        End With
    End Sub
    Public Function PopuniUFakture(_IdUFaktura As Integer()) As Boolean
        Using conn As New SQLiteConnection(ConnString)
            conn.Open()

            ' The unpaid default is 0, and the next rbr is the highest existing one plus 1
            ' (payments 1 and 2 give 3, none gives 1); Model "A" with PozivBroj "9" gives "A 9".
            Dim sql As String = "SELECT ufakt.ID, Broj, Datum, part.Naziv, part.IBAN, IFNULL(Model || ' ','') || IFNULL(PozivBroj,''), IFNULL(curr.Sifra, @OsnovnaValuta), Sveukupno, ifnull((SELECT SUM(Iznos) FROM UFakturePlacanje WHERE IDUFakture = ufakt.ID),0), DobavljacBroj, ifnull((SELECT MAX(rbr) FROM UFakturePlacanje WHERE IDUFakture = ufakt.ID),0)+1
                                    FROM UFakture ufakt
                                    JOIN Partneri part ON ufakt.Partner = part.ID
                                    LEFT JOIN Valute curr ON curr.ID = ufakt.IDValuta
                                    WHERE ufakt.ID IN " & DajIndexiSqlIn(_IdUFaktura) & "ORDER BY Broj"

            Dim dr As DataRow

            dr = Nothing

            Dim cmdap As New SQLiteCommand(sql, conn)
            cmdap.Parameters.AddWithValue("@OsnovnaValuta", OsnovnaValuta)
            Dim r As SQLiteDataReader = cmdap.ExecuteReader(CommandBehavior.CloseConnection)
            While r.Read()
                dr = TablePayments.NewRow()

                ' Columns are copied by position, so the SELECT order must match TablePayments
                ' columns ID through MaxRbrUplata; the last three columns are filled below.
                For i As Integer = 0 To r.FieldCount - 1
                    dr(i) = r.Item(i)
                Next

                dr.Item("Opis") = DajOpis(dr.Item("DobavljacBroj").ToString)

                ' Amount still due, for example 100 total minus 40 already paid gives 60.
                dr.Item("Platiti") = CDec(dr!Sveukupno - CDec(dr!Placeno))
                ' This GUID is how DodajPaymentBaza finds the row again, through
                ' PaymentStatus.merERPPaymentId.
                dr("GUID") = Guid.NewGuid
                TablePayments.Rows.Add(dr)

            End While
            ' CloseConnection makes closing the reader also close the connection.
            r.Close() : r = Nothing

        End Using

    End Function

    Public Function DodajPaymentBaza(inPaymentList As List(Of PaymentStatus)) As Boolean
        ' Runs outside the Try, so if no account has this ID the index 0 throws to the caller
        ' without the message box.
        Dim selectedZIRO As DataRow = TableAccounts.Select("ID =" & IDAccount.ToString())(0)

        Using conn As New SQLiteConnection(ConnString)


            Dim Tran As SQLiteTransaction = Nothing

            Try

                conn.Open()
                Tran = conn.BeginTransaction()


                '---------- EPLATI Payments ------------------
                Dim sql As String = "INSERT INTO EPlatiPayments (
                               VrstaDokument,
                               IDDokument,
                               IDZiro,
                               merERPPaymentId,
                               endToEndIdentification,
                               DEBTAccount,
                               CREDAccount,
                               CREDName,
                               transactionStatus,
                               merPaymentId,
                               merChangeTime,
                               scaRedirect,
                               paymentAmount,
                               paymentCurrency
                           )
                           VALUES (
                               0,
                               @IDDokument,
                               @IDZiro,
                               @merERPPaymentId,
                               @endToEndIdentification,
                               @DEBTAccount,
                               @CREDAccount,
                               @CREDName,
                               @transactionStatus,
                               @merPaymentId,
                               @merChangeTime,
                               @scaRedirect,
                               @paymentAmount,
                               @paymentCurrency
                           )"
                ' One command and one parameter set serve all three statements; @Finished and @rbr
                ' are used only by the UFakturePlacanje insert.
                Dim cmd As New SQLiteCommand(sql, conn)

                With cmd.Parameters
                    .Clear()
                    .Add("@IDDokument", DbType.Int32)
                    .Add("@IDZiro", DbType.Int32)
                    .Add("@merERPPaymentId", DbType.String)
                    .Add("@endToEndIdentification", DbType.String)
                    .Add("@DEBTAccount", DbType.String)
                    .Add("@CREDAccount", DbType.String)
                    .Add("@CREDName", DbType.String)
                    .Add("@transactionStatus", DbType.String)
                    .Add("@merPaymentId", DbType.String)
                    .Add("@merChangeTime", DbType.DateTime)
                    .Add("@scaRedirect", DbType.String)
                    .Add("@paymentAmount", DbType.Decimal)
                    .Add("@paymentCurrency", DbType.String)
                    .Add("@Finished", DbType.Int32)
                    .Add("@rbr", DbType.Int32)
                End With
                Dim selectedUFaktura As DataRow

                For Each Ps In inPaymentList

                    ' Reset on every pass because the previous pass may have left the
                    ' UFakturePlacanje insert or the UFakture update in CommandText.
                    cmd.CommandText = sql

                    ' An unknown GUID leaves the result empty, so indexing throws and the Catch
                    ' rolls back every row written so far.
                    selectedUFaktura = TablePayments.Select("GUID = '" & Ps.merERPPaymentId & "'")(0)

                    With cmd.Parameters
                        .Item("@IDDokument").Value = selectedUFaktura!ID
                        .Item("@IDZiro").Value = IDAccount
                        .Item("@merERPPaymentId").Value = Ps.merERPPaymentId
                        .Item("@endToEndIdentification").Value = selectedUFaktura!PozivBroj
                        .Item("@DEBTAccount").Value = selectedZIRO!IBAN
                        .Item("@CREDAccount").Value = selectedUFaktura!IBAN
                        .Item("@CREDName").Value = selectedUFaktura!Partner
                        .Item("@transactionStatus").Value = Ps.transactionStatus
                        .Item("@merPaymentId").Value = Ps.merPaymentId
                        .Item("@merChangeTime").Value = Ps.merChangeTime
                        .Item("@scaRedirect").Value = Ps.scaRedirect
                        .Item("@paymentAmount").Value = selectedUFaktura!Platiti
                        .Item("@paymentCurrency").Value = selectedUFaktura!ValutaString
                        ' The UFakturePlacanje insert runs only for statuses outside
                        ' ePaymentRejectedStatuses, so the Finished value it stores is always 0.
                        .Item("@Finished").Value = IIf(ePaymentRejectedStatuses.Contains(Ps.transactionStatus), 1, 0)
                        .Item("@rbr").Value = selectedUFaktura!MaxRbrUplata
                    End With


                    cmd.ExecuteNonQuery()

                    ' A rejected status is kept only in EPlatiPayments and adds no payment against
                    ' the invoice.
                    If Not ePaymentRejectedStatuses.Contains(Ps.transactionStatus) Then


                        cmd.CommandText = "INSERT INTO UFakturePlacanje (IDUfakture, Datum, Iznos, rbr, merPaymentId, Finished)
                                                 VALUES (@IDDokument, @merChangeTime, @paymentAmount, @rbr, @merPaymentId, @Finished)"
                        cmd.ExecuteNonQuery()

                        'ovdje bi sad trebalo provjeriti ako je uplaćen iznos veći ili jednak iznosu fakture, onda se označi faktura kao plaćena
                        '20180525-nemozes to samo urediti na serveru
                        If CDec(selectedUFaktura!Platiti) + CDec(selectedUFaktura!Placeno) >= CDec(selectedUFaktura!Sveukupno) Then
                            cmd.CommandText = "UPDATE UFakture SET Placeno = 1, PlacenoDatum = @merChangeTime WHERE ID = @IDDokument"
                            cmd.ExecuteNonQuery()
                        End If

                    End If
                Next
                'end_sql_for_each_row

                Tran.Commit()
                Return True

            Catch ex As Exception
                ' Rollback undoes all rows of the batch, so either every status is saved or none
                ' is.
                If Tran IsNot Nothing Then Tran.Rollback()
                MsgBox("Greška kod spremanja paymenta u bazu !" & vbNewLine & "Opis greške : " & ex.Message)
                Return False
            Finally
                ' Runs after the Return in both branches, closing the connection whether the
                ' commit or the rollback happened.
                conn.Close()

            End Try
        End Using
    End Function
    ''' <summary>
    ''' Joins the company's description prefix and the supplier number with no separator, for
    ''' example "R-" and "15" give "R-15"; an empty part is skipped, and both empty give an empty
    ''' string.
    ''' </summary>
    Private Function DajOpis(_DobavljacBroj As String) As String
        Dim str As String = String.Empty
        If Not String.IsNullOrEmpty(kOpcijeTvrtka.MerTpp_OpisPlacanja) Then
            str = kOpcijeTvrtka.MerTpp_OpisPlacanja
        End If
        If Not String.IsNullOrEmpty(_DobavljacBroj) Then
            str &= _DobavljacBroj
        End If
        Return str
    End Function
End Class
