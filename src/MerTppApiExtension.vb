' Keeps in-memory tables for consents, payments and transaction statuses and moves data between
' them and a SQLite database. The constructor builds the empty table schemas, stores the
' connection string, sets the default payment date range and writes the company options into
' module-level state. PopuniPayments reloads TablePayments from EPlatiPayments for the range in
' PaymentsFrom and PaymentsTo, so that range must be set before the call. SpremiTransakcije writes
' rows of the Transactions table held by KlasaGetTransakcije into one of several payment tables,
' all inside a single database transaction.
Imports System.Data.SQLite
Public Class MerTppApiExtension

    ''' <summary>
    ''' Supplies the Transactions table that SpremiTransakcije reads, and nothing in this class
    ''' creates it, so it must be assigned before that call.
    ''' </summary>
    Public Property KlasaGetTransakcije As EplatiGetTransactionsExtension

    Public Property TableConsents As DataTable

    Public Property TablePayments As DataTable

    Public Property TableTransactionStatus As DataTable

    ''' <summary>
    ''' Inclusive bounds of the Datum filter in PopuniPayments.
    ''' </summary>
    Public Property PaymentsFrom As DateTime

    Public Property PaymentsTo As DateTime

    Public Property Popunjavam As Boolean

    ''' <summary>
    ''' Each database method opens and disposes its own connection from this string, so no
    ''' connection stays open between calls.
    ''' </summary>
    Private Property ConnString As String

    Public Sub New(mConnString As String, bOpcijeTvrtka As Tipovi.OpcijeTvrtka)
        Initialize()
        ConnString = mConnString
        ' The default range runs from 00:00:00 on 1 January of the current year to 23:59:59 today.
        PaymentsFrom = New DateTime(Now.Year, 1, 1, 0, 0, 0)
        PaymentsTo = New DateTime(Now.Year, Now.Month, Now.Day, 23, 59, 59)
        ' This assignment writes to module-level state, so each new instance replaces the options
        ' set by an earlier one.
        Module1.kOpcijeTvrtka = bOpcijeTvrtka
    End Sub

    ''' <summary>
    ''' Column order in TablePayments matters because PopuniPayments copies reader fields by
    ''' position. Its first sixteen columns must match the SELECT list one to one.
    ''' </summary>
    Private Sub Initialize()
        TableConsents = New DataTable("Consents")
        With TableConsents.Columns
            .Add("merConsentId", GetType(String))
            .Add("vbdi", GetType(String))
            .Add("bic", GetType(String))
            .Add("bankName", GetType(String))
            .Add("merChangeTime", GetType(DateTime))
            .Add("consentStatus", GetType(String))
            .Add("consentStatusDesc", GetType(String))
            .Add("validFrom", GetType(DateTime))
            .Add("validThru", GetType(DateTime))
            .Add("frequency", GetType(Integer))
        End With
        TablePayments = New DataTable("Payments")
        With TablePayments.Columns
            .Add("Id", GetType(Integer))
            .Add("Datum", GetType(DateTime))
            .Add("VrstaDokument", GetType(Integer))
            .Add("IDDokument", GetType(Integer))
            .Add("merERPPaymentId", GetType(String))
            .Add("endToEndIdentification", GetType(String))
            .Add("DEBTCurrency", GetType(String))
            .Add("DEBTAccount", GetType(String))
            .Add("CREDCurrency", GetType(String))
            .Add("CREDAccount", GetType(String))
            .Add("CREDName", GetType(String))
            .Add("transactionStatus", GetType(String))
            .Add("merPaymentId", GetType(String))
            .Add("merChangeTime", GetType(String))
            .Add("scaRedirect", GetType(String))
            .Add("Finished", GetType(Integer))
            .Add("BrojDokuemnta", GetType(String))
        End With
        ' A lookup of status codes with two flags: rejecting and finished.
        TableTransactionStatus = New DataTable("TransactionStatus")
        With TableTransactionStatus.Columns
            .Add("sifra", GetType(String))
            .Add("naziv", GetType(String))
            .Add("rejecting", GetType(Integer))
            .Add("finished", GetType(Integer))
        End With
        ' Every seeded code has finished set to 1. Only BLCK, CANC and RJCT also have rejecting
        ' set to 1.
        TableTransactionStatus.Rows.Add("ACCC", "Namirenje na računu primatelja je završeno", 0, 1)
        TableTransactionStatus.Rows.Add("ACSC", "Namirenje dovršeno", 0, 1)
        TableTransactionStatus.Rows.Add("BLCK", "Blokirano", 1, 1)
        TableTransactionStatus.Rows.Add("CANC", "Otkazano", 1, 1)
        TableTransactionStatus.Rows.Add("RJCT", "Odbijeno", 1, 1)
    End Sub
    ''' <summary>
    ''' Replaces the content of TablePayments with the rows whose Datum lies in the configured
    ''' range. It returns 0 whether or not any rows were found.
    ''' </summary>
    Public Function PopuniPayments() As Integer
        Using conn As New SQLiteConnection(ConnString)
            TablePayments.Rows.Clear()
            conn.Open()

            Dim cmd = New SQLiteCommand("
                    SELECT Id,
                       Datum,
                       VrstaDokument,
                       IDDokument,
                       merERPPaymentId,
                       endToEndIdentification,
                       DEBTCurrency,
                       DEBTAccount,
                       CREDCurrency,
                       CREDAccount,
                       CREDName,
                       transactionStatus,
                       merPaymentId,
                       merChangeTime,
                       scaRedirect,
                       Finished
                    FROM EPlatiPayments WHERE Datum BETWEEN @DatumOd AND @DatumDo", conn)
            ' BETWEEN includes both ends, which is why the default upper bound is 23:59:59. With
            ' that bound, a payment dated earlier today is still loaded.
            cmd.Parameters.AddWithValue("@DatumOd", PaymentsFrom)
            cmd.Parameters.AddWithValue("@DatumDo", PaymentsTo)
            Dim reader = cmd.ExecuteReader(CommandBehavior.CloseConnection)
            Dim drNew As DataRow
            Do While reader.Read
                drNew = TablePayments.NewRow
                ' The query returns sixteen fields, so the last column, BrojDokuemnta, stays
                ' DBNull on every loaded row.
                For i = 0 To reader.FieldCount - 1
                    drNew(i) = reader(i)
                Next
                TablePayments.Rows.Add(drNew)
            Loop
            reader.Close()
            reader = Nothing
        End Using
        Return 0
    End Function

    ''' <summary>
    ''' Returns True when every qualifying row was written or none qualified, and False when any
    ''' step failed.
    ''' </summary>
    Public Function SpremiTransakcije() As Boolean
        Dim bReturn = True
        ' Only rows with a DocumentId of 0 or more are saved. This lookup runs outside the Try, so
        ' an error here reaches the caller instead of producing False.
        Dim aRowsInsert = KlasaGetTransakcije.Transactions.Select("DocumentId > -1")


        If aRowsInsert.Length > 0 Then
            Using conn As New SQLiteConnection(ConnString)
                Dim trans As SQLiteTransaction = Nothing
                Try
                    conn.Open()
                    trans = conn.BeginTransaction
                    ' One command serves both the count query and the insert. Its parameters are
                    ' declared once, and only their values and the command text change per row.
                    Dim insertcmd As New SQLiteCommand(String.Empty, conn)

                    With insertcmd.Parameters
                        .Add("@DocumentId", DbType.Int32)
                        .Add("@Datum", DbType.DateTime)
                        .Add("@Iznos", DbType.Decimal)
                        .Add("@entryReference", DbType.String)
                        .Add("@rbr", DbType.Int32)
                    End With
                    Dim rezultat
                    Dim lastrbr
                    Dim sqlcommand = String.Empty
                    For Each r As DataRow In aRowsInsert
                        insertcmd.Parameters("@DocumentId").Value = r("DocumentId")
                        insertcmd.Parameters("@Datum").Value = r("Datum")
                        ' The stored amount is never negative: a transactionAmount of -150.00 is
                        ' saved as 150.00.
                        insertcmd.Parameters("@Iznos").Value = Math.Abs(CDec(r("transactionAmount")))
                        insertcmd.Parameters("@entryReference").Value = r("entryReference")
                        ' VrstaDokument chooses the table: 0, 2, 3 and 4 map to UFakturePlacanje,
                        ' FakturePlacanje, FaktureMaloPlacanje and AvansRacunPlacanje. A value of
                        ' 1 throws, and the Catch turns that into a rollback and False.
                        Select Case r("VrstaDokument").ToString()
                            Case "0"
                                sqlcommand = "SELECT COUNT(*) FROM UFakturePlacanje WHERE entryReference=@entryReference"
                            Case "1"
                                Throw New NotImplementedException
                            Case "2"
                                sqlcommand = "SELECT COUNT(*) FROM FakturePlacanje WHERE entryReference=@entryReference"
                            Case "3"
                                sqlcommand = "SELECT COUNT(*) FROM FaktureMaloPlacanje WHERE entryReference=@entryReference"
                            Case "4"
                                sqlcommand = "SELECT COUNT(*) FROM AvansRacunPlacanje WHERE entryReference=@entryReference"
                        End Select
                        insertcmd.CommandText = sqlcommand
                        ' rbr is one more than the rows already holding this entryReference, so
                        ' with two existing rows the new one gets 3. Rows inserted earlier in this
                        ' call are counted too, because they share the connection.
                        rezultat = insertcmd.ExecuteScalar()
                        If rezultat IsNot Nothing Then
                            lastrbr = CInt(rezultat) + 1
                        End If
                        insertcmd.Parameters("@rbr").Value = lastrbr
                        ' The target table must match the one counted above, so that rbr is
                        ' numbered within the table it is written to.
                        Select Case r("VrstaDokument").ToString()
                            Case "0"
                                sqlcommand = "INSERT INTO UFakturePlacanje (IDUFakture,Datum,Iznos,entryReference, rbr) VALUES (@DocumentId,@Datum,@Iznos,@entryReference,@rbr)"
                            Case "1"
                                Throw New NotImplementedException
                            Case "2"
                                sqlcommand = "INSERT INTO FakturePlacanje (IDFakture,Datum,Iznos,entryReference, rbr) VALUES (@DocumentId,@Datum,@Iznos,@entryReference,@rbr)"
                            Case "3"
                                sqlcommand = "INSERT INTO FaktureMaloPlacanje (IDFakture,Datum,Iznos,entryReference, rbr) VALUES (@DocumentId,@Datum,@Iznos,@entryReference,@rbr)"
                            Case "4"
                                sqlcommand = "INSERT INTO AvansRacunPlacanje (IDAvansRacun,Datum,Iznos,entryReference, rbr) VALUES (@DocumentId,@Datum,@Iznos,@entryReference,@rbr)"
                        End Select
                        insertcmd.CommandText = sqlcommand
                        insertcmd.ExecuteNonQuery()
                    Next
                    ' The commit runs only after every row succeeded.
                    trans.Commit()
                Catch ex As Exception
                    ' Any failure ends the loop and the method returns False without passing the
                    ' exception on. The transaction is rolled back, so no row of this call stays
                    ' written.
                    If trans IsNot Nothing Then trans.Rollback()
                    bReturn = False
                End Try

            End Using
        End If


        Return bReturn
    End Function


End Class
