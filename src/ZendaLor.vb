' Keeps a local register of electronic documents exchanged through an external command-line
' executable, stored in the SQLite table ZendaLor and read through the view ZendaLorView.
' Construction builds the lookup tables and the document list, ensures IN and OUT folders under
' the data root, and loads the list. A download or status run starts the executable, waits for it
' and loads the XML it leaves in the working directory. The caller passes that XML to
' ObradiPreuzimanjeDokumenata or ObradiAzuriranjeDokumenata, which save attachments under IN,
' write database rows and mirror them in TablicaDokumenti. Other helpers build incoming invoices
' and fill tax, unit and GTIN fields from the shared kGlavna tables.
Imports System.ComponentModel
Imports System.Data.SQLite
Imports System.Globalization
Imports System.IO
''' <summary>
''' Almost every setter raises PropertyChanged so that a bound view can follow the state. All
''' methods share the document list, the filter fields and the connection string held in the fields
''' below, so filters must be set before Popuni is called for them to take effect.
''' </summary>
Public Class ZendaLor
    Implements ComponentModel.INotifyPropertyChanged

    ''' <summary>
    ''' Raised only when DatumOd, DatumDo or VrstaPregled is set; the text filters and the status
    ''' filter do not raise it. Nothing in this class handles the event, so the list is reloaded
    ''' only if a subscriber calls Popuni.
    ''' </summary>
    Public Event FilterPromijenjen()

    ''' <summary>
    ''' Public readonly properties
    ''' </summary>
    Public ReadOnly Property eSoftwareID As String
        Get
            ' The value comes from the initializer of _eSoftwareID and is read only when the
            ' -softwareid argument is built for the external executable.
            Return _eSoftwareID
        End Get
    End Property

    ''' <summary>
    ''' Public properties
    ''' </summary>
    Public Property eUserName As String
        Get
            Return _eUserName
        End Get
        Set(value As String)
            _eUserName = value
            ' The constructor and PromijeniFirmu assign credentials through this property rather
            ' than the field, so a bound view is notified when the firm is switched.
            NotifyPropertyChanged("eUserName")
        End Set
    End Property
    Public Property eUserOIB As String
        Get
            ' AzurirajDokumente and PreuzmiDokumente overwrite the backing field with their m_eoib
            ' argument before building the command line, so the value sent as -oib is the one
            ' passed to the latest run, and those assignments raise no PropertyChanged.
            Return _eUserOIB
        End Get
        Set(value As String)
            _eUserOIB = value
            NotifyPropertyChanged("eUserOIB")
        End Set
    End Property
    Public Property ePassword As String
        Get
            ' Inserted into the argument string after -pass as it stands, without quotes, in the
            ' same way as the user name and OIB.
            Return _ePassword
        End Get
        Set(value As String)
            _ePassword = value
            NotifyPropertyChanged("ePassword")
        End Set
    End Property
    Public Property zendaLorExePath As String
        Get
            ' Used as ProcessStartInfo.FileName for both executable runs; because UseShellExecute
            ' is True, the shell resolves and starts it.
            Return _zendaLorExePath
        End Get
        Set(value As String)
            _zendaLorExePath = value
            NotifyPropertyChanged("zendaLorExePath")
        End Set
    End Property
    ''' <summary>
    ''' Private i zaštićeni properties
    ''' </summary>
    Private _eSoftwareID As String = "YOUR_SOFTWARE_ID"
    Private _eUserName As String
    Private _eUserOIB As String
    Private _ePassword As String
    Private _zendaLorExePath As String
    ''' <summary>
    ''' Each database method opens its own SQLiteConnection with this string and closes it before
    ''' returning, so no connection stays open between calls; PromijeniFirmu swaps the string to
    ''' point the whole class at another database.
    ''' </summary>
    Private _ConnString As String
    Private Property ConnString() As String
        Get
            Return _ConnString
        End Get
        Set(value As String)
            _ConnString = value
        End Set
    End Property
    ''' <summary>
    ''' Range applied to DatumObrade by a full Popuni. Only the day parts matter there, because
    ''' Popuni widens the range to midnight at the start and 23:59:59 at the end.
    ''' </summary>
    Private _DatumOd As DateTime
    Private _DatumDo As DateTime
    ''' <summary>
    ''' Single in-memory list shared by the whole class: Popuni fills or refreshes it, the download
    ''' handlers append rows after a successful insert, and ObradiAzuriranjeDokumenata edits
    ''' statuses in it.
    ''' </summary>
    Private _TablicaDokumenti As DataTable
    ''' <summary>
    ''' An empty text filter, or a status of -1, means that Popuni adds no condition for that field.
    ''' </summary>
    Private _FilterPrimatelj As String = String.Empty
    Private _FilterOIB As String = String.Empty
    Private _FilterMail As String = String.Empty
    Private _FilterElectronicID As String = String.Empty
    Private _FilterStatusDokumenta As Integer = -1
    ''' <summary>
    ''' The lookup tables in this group are built once by InicijalizirajTablice; no method here
    ''' reloads them from the database.
    ''' </summary>
    Private _TablicaStatusDokumenta As DataTable
    Private _TablicaTaxType As DataTable
    Private _TablicaEANKolona As DataTable
    Private _TablicaQuantityCode As DataTable
    Private _TablicaVrstaDokumenta As DataTable
    Private _TablicaVrstaPregled As DataTable
    ''' <summary>
    ''' -1 shows all documents, 0 only rows with VrstaDokumenta above -1, and any other value only
    ''' rows below 0, so a value such as 2 behaves like 1.
    ''' </summary>
    Private _VrstaPregled As Integer = -1
    ''' <summary>
    ''' Becomes True only when the expected result file exists after a run. Each run clears it first
    ''' through the field, so the reset itself raises no PropertyChanged.
    ''' </summary>
    Private _PreuzeoDokumente As Boolean
    ''' <summary>
    ''' Reset by ObradiAzuriranjeDokumenata and ObradiPreuzimanjeDokumenata and incremented through
    ''' the field for each row written, so none of these changes raises PropertyChanged.
    ''' </summary>
    Private _UkupnoPreuzetoDokumenata As Integer
    ''' <summary>
    ''' Stays Nothing while no received document has been recorded in the database.
    ''' </summary>
    Private _DatumZadnjePreuzimanje As Nullable(Of DateTime)
    ''' <summary>
    ''' Window sent to the executable as -startdate and -enddate. It starts equal to the list range,
    ''' and DajDatumZadnjegPreuzimanja moves its end to the current time.
    ''' </summary>
    Private _PreuzimanjeOd As DateTime
    Private _PreuzimanjeDo As DateTime

    ''' <summary>
    ''' Root of the per-firm document folders; received files go into IN\&lt;ElectronicID&gt; below
    ''' it.
    ''' </summary>
    Private _PutDoRootDirektorija As String

    ''' <summary>
    ''' True while Popuni reads the database; Popuni and DajDatumZadnjegPreuzimanja both clear it
    ''' through the field, so those changes raise no PropertyChanged.
    ''' </summary>
    Private _Popunjavam As Boolean

    '1.2
    Private _TablicaAzurirani As DataTable

    ''' <summary>
    ''' Attachment node shared between calls. ObradiOutgoingInvoicesData sets it for each invoice
    ''' and DodajUlazniRacun reads it, so DodajUlazniRacun uses the node left by the most recent
    ''' ObradiOutgoingInvoicesData call, which may belong to a different invoice than the node it is
    ''' given.
    ''' </summary>
    Private xmlNodeAtt As Xml.XmlNode


    ''' <summary>
    ''' Repoints the instance to another firm: the connection string, data root and credentials are
    ''' replaced, then the folders are ensured and the list is reloaded with the current filters.
    ''' The software ID, option objects, date ranges and filters keep their values.
    ''' </summary>
    Public Function PromijeniFirmu(m_user_name As String, m_password As String, m_ConnString As String, m_dataPathString As String) As Byte
        _ConnString = m_ConnString
        _PutDoRootDirektorija = m_dataPathString

        eUserName = m_user_name
        ePassword = m_password

        provjeriDirektorij()
        Popuni()
    End Function
    ''' <summary>
    ''' InicijalizirajTablice must run first, because Popuni at the end clears and fills
    ''' _TablicaDokumenti, which would otherwise still be Nothing.
    ''' </summary>
    Public Sub New(m_user_name As String, m_password As String, m_ConnString As String, m_dataPathString As String, m_zendalorexepath As String, bGlavna As Baza.Glavna, bOpcijeTvrtka As Tipovi.OpcijeTvrtka, bOpcijeOperater As Tipovi.OpcijeOperater, bOpcijeLokalno As Tipovi.OpcijeLokalno)
        InicijalizirajTablice()
        _VrstaPregled = -1

        ' The default list range runs from 00:00:01 on 1 January of the current year to 23:59:59
        ' today; Popuni moves the start to midnight anyway, so the extra second has no effect on
        ' the query.
        _DatumOd = New DateTime(Now.Year, 1, 1, 0, 0, 1)
        _DatumDo = New DateTime(Now.Year, Now.Month, Now.Day, 23, 59, 59)

        ' The download window starts as a copy of the list range.
        _PreuzimanjeOd = _DatumOd
        _PreuzimanjeDo = _DatumDo

        _ConnString = m_ConnString

        ' These repeat the field initializers, so a new instance starts with no text or status
        ' filter.
        _FilterElectronicID = String.Empty
        _FilterMail = String.Empty
        _FilterOIB = String.Empty
        _FilterPrimatelj = String.Empty
        _FilterStatusDokumenta = -1

        _PutDoRootDirektorija = m_dataPathString
        _zendaLorExePath = m_zendalorexepath

        eUserName = m_user_name
        ePassword = m_password

        ' These shared objects supply the partner, article, unit and tax tables and the
        ' working-directory and company options used by the download and XML helpers, so they must
        ' be assigned before any of those methods runs.
        kGlavna = bGlavna
        kOpcijeTvrtka = bOpcijeTvrtka
        kOpcijeLokalno = bOpcijeLokalno
        kOpcijeOperater = bOpcijeOperater

        ' The result of provjeriDirektorij is not checked; Popuni runs even when the folders could
        ' not be created, after a message box has been shown.
        provjeriDirektorij()
        Popuni()
    End Sub

    Public Property DatumOd() As DateTime
        Get
            Return _DatumOd
        End Get
        Set(ByVal value As DateTime)
            _DatumOd = value
            NotifyPropertyChanged("DatumOd")
            ' After the property notification the filter event is raised, but the list itself is
            ' not reloaded here.
            RaiseEvent FilterPromijenjen()
        End Set
    End Property
    Public Property DatumDo() As DateTime
        Get
            Return _DatumDo
        End Get
        Set(ByVal value As DateTime)
            _DatumDo = value
            NotifyPropertyChanged("DatumDo")
            RaiseEvent FilterPromijenjen()
        End Set
    End Property

    Public Property TablicaDokumenti() As DataTable
        Get
            Return _TablicaDokumenti
        End Get
        Set(ByVal value As DataTable)
            ' Popuni and the download handlers use the field and this property interchangeably, so
            ' a replacement table becomes the target of every later load and insert.
            _TablicaDokumenti = value
            NotifyPropertyChanged("TablicaDokumenti")
        End Set
    End Property

    Public Property FilterPrimatelj As String
        Get
            Return _FilterPrimatelj
        End Get
        Set(value As String)
            ' Popuni matches this as a substring of KolonaNaziv, not of NAZIV_PRIMATELJ; for
            ' received invoices KolonaNaziv holds the sender name. Setting it does not raise
            ' FilterPromijenjen.
            _FilterPrimatelj = value
            NotifyPropertyChanged("FilterPrimatelj")
        End Set
    End Property
    Public Property FilterOIB As String
        Get
            Return _FilterOIB
        End Get
        Set(value As String)
            ' Matched as a substring of KolonaOIB, which for received invoices holds the sender
            ' OIB.
            _FilterOIB = value
            NotifyPropertyChanged("FilterOIB")
        End Set
    End Property
    Public Property FilterMail As String
        Get
            Return _FilterMail
        End Get
        Set(value As String)
            ' Matched as a substring of KolonaMail, which for received invoices holds the sender
            ' mail.
            _FilterMail = value
            NotifyPropertyChanged("FilterMail")
        End Set
    End Property
    Public Property FilterElectronicID As String
        Get
            Return _FilterElectronicID
        End Get
        Set(value As String)
            ' Matched as a substring of ElectronicID; percent signs are removed before matching,
            ' so they cannot act as wildcards.
            _FilterElectronicID = value
            NotifyPropertyChanged("FilterElectronicID")
        End Set
    End Property
    Public Property FilterStatusDokumenta As Integer
        Get
            Return _FilterStatusDokumenta
        End Get
        Set(value As Integer)
            ' Compared for equality with StatusDokumenta when above -1; TablicaStatusDokumenta
            ' lists the codes, with -1 for all.
            _FilterStatusDokumenta = value
            NotifyPropertyChanged("FilterStatusDokumenta")
        End Set
    End Property
    ''' <summary>
    ''' Clears only the four text filters; the status filter, view selection and dates stay as they
    ''' are, and the list is not reloaded. Each assignment goes through its property, so four
    ''' PropertyChanged events are raised. Returns 0.
    ''' </summary>
    Public Function CistiFilter() As Byte
        FilterElectronicID = String.Empty
        FilterMail = String.Empty
        FilterOIB = String.Empty
        FilterPrimatelj = String.Empty
        Return 0
    End Function

    Public Property TablicaStatusDokumenta() As DataTable
        Get
            Return _TablicaStatusDokumenta
        End Get
        Set(ByVal value As DataTable)
            _TablicaStatusDokumenta = value
            NotifyPropertyChanged("TablicaStatusDokumenta")
        End Set
    End Property
    ''' <summary>
    ''' Rows are keyed by CategoryID, which EDokumentPopuniPorez and EAvansDokumentPopuniPorez match
    ''' against the XMLOznaka of a tax row.
    ''' </summary>
    Public Property TablicaTaxType() As DataTable
        Get
            Return _TablicaTaxType
        End Get
        Set(ByVal value As DataTable)
            _TablicaTaxType = value
            NotifyPropertyChanged("TablicaTaxType")
        End Set
    End Property
    Public Property TablicaEANKolona() As DataTable
        Get
            Return _TablicaEANKolona
        End Get
        Set(ByVal value As DataTable)
            _TablicaEANKolona = value
            NotifyPropertyChanged("TablicaEANKolona")
        End Set
    End Property
    Public Property TablicaQuantityCode() As DataTable
        Get
            Return _TablicaQuantityCode
        End Get
        Set(ByVal value As DataTable)
            _TablicaQuantityCode = value
            NotifyPropertyChanged("TablicaQuantityCode")
        End Set
    End Property
    Public Property TablicaVrstaDokumenta() As DataTable
        Get
            Return _TablicaVrstaDokumenta
        End Get
        Set(ByVal value As DataTable)
            _TablicaVrstaDokumenta = value
            NotifyPropertyChanged("TablicaVrstaDokumenta")
        End Set
    End Property

    Public Property TablicaVrstaPregled() As DataTable
        Get
            Return _TablicaVrstaPregled
        End Get
        Set(ByVal value As DataTable)
            _TablicaVrstaPregled = value
            NotifyPropertyChanged("TablicaVrstaPregled")
        End Set
    End Property
    Public Property VrstaPregled As Integer
        Get
            Return _VrstaPregled
        End Get
        Set(value As Integer)
            _VrstaPregled = value
            NotifyPropertyChanged("VrstaPregled")
            ' Raises FilterPromijenjen like the date setters; Popuni reads _VrstaPregled on its
            ' next full reload.
            RaiseEvent FilterPromijenjen()
        End Set
    End Property

    Public Property PreuzeoDokumente As Boolean
        Get
            Return _PreuzeoDokumente
        End Get
        Set(value As Boolean)
            _PreuzeoDokumente = value
            NotifyPropertyChanged("PreuzeoDokumente")
        End Set
    End Property

    Public Property UkupnoPreuzetoDokumenata As Integer
        Get
            Return _UkupnoPreuzetoDokumenata
        End Get
        Set(value As Integer)
            _UkupnoPreuzetoDokumenata = value
            NotifyPropertyChanged("UkupnoPreuzetoDokumenata")
        End Set
    End Property

    Public Property DatumZadnjePreuzimanje As Nullable(Of DateTime)
        Get
            Return _DatumZadnjePreuzimanje
        End Get
        Set(value As Nullable(Of DateTime))
            ' Nullable so that a database with no received documents can report no last download.
            _DatumZadnjePreuzimanje = value
            NotifyPropertyChanged("DatumZadnjePreuzimanje")
        End Set
    End Property

    Public Property PreuzimanjeOd As DateTime
        Get
            Return _PreuzimanjeOd
        End Get
        Set(value As DateTime)
            _PreuzimanjeOd = value
            NotifyPropertyChanged("PreuzimanjeOd")
        End Set
    End Property

    Public Property PreuzimanjeDo As DateTime
        Get
            Return _PreuzimanjeDo
        End Get
        Set(value As DateTime)
            _PreuzimanjeDo = value
            NotifyPropertyChanged("PreuzimanjeDo")
        End Set
    End Property
    Public ReadOnly Property PutDoRootDirektorija As String
        Get
            ' Changed only by the constructor and PromijeniFirmu; there is no setter.
            Return _PutDoRootDirektorija
        End Get
    End Property

    Public Property Popunjavam As Boolean
        Get
            Return _Popunjavam
        End Get
        Set(value As Boolean)
            ' Popuni and DajDatumZadnjegPreuzimanja change the field directly, so PropertyChanged
            ' for this property fires only when the property itself is assigned.
            _Popunjavam = value
            NotifyPropertyChanged("Popunjavam")
        End Set
    End Property

    ''' <summary>
    ''' Creates the data root with its OUT and IN subfolders, or adds whichever subfolder is
    ''' missing. Directory.CreateDirectory also creates missing parents and does nothing for an
    ''' existing folder. Both branches return True; any exception, such as an empty or invalid root
    ''' path, is shown in a message box and gives False.
    ''' </summary>
    Public Function provjeriDirektorij() As Boolean
        Try

            If Not Directory.Exists(PutDoRootDirektorija) Then
                Directory.CreateDirectory(PutDoRootDirektorija)
                ' The Windows file APIs accept forward slashes as separators, so root & "/OUT" and
                ' root & "\OUT" name the same folder.
                Directory.CreateDirectory(PutDoRootDirektorija & "/OUT")
                Directory.CreateDirectory(PutDoRootDirektorija & "/IN")
                Return True
            Else
                If Not Directory.Exists(PutDoRootDirektorija & "/OUT") Then
                    Directory.CreateDirectory(PutDoRootDirektorija & "/OUT")
                End If
                If Not Directory.Exists(PutDoRootDirektorija & "/IN") Then
                    Directory.CreateDirectory(PutDoRootDirektorija & "/IN")
                End If

                Return True
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Returns the given path when no file exists there; otherwise it tries name(1).ext,
    ''' name(2).ext and so on in the same folder and returns the first free one. Example: with a.pdf
    ''' and a(1).pdf present, the result is a(2).pdf. If every suffix up to 10000 is taken, the
    ''' original path is returned unchanged.
    ''' </summary>
    Public Function provjeriFIleName(_file_name_in As String) As String
        Dim vRet As String = _file_name_in

        If File.Exists(_file_name_in) Then
            Dim vFileNameNoExt As String = Path.GetFileNameWithoutExtension(_file_name_in)
            Dim vFileExt As String = Path.GetExtension(_file_name_in)
            ' Directory.GetParent gives the file's folder, so the numbered names are built beside
            ' the original.
            Dim vDir As String = Directory.GetParent(_file_name_in).FullName
            For Ind = 1 To 10000
                If Not File.Exists(vDir & "/" & vFileNameNoExt & "(" & Ind.ToString & ")" & vFileExt) Then
                    vRet = vDir & "/" & vFileNameNoExt & "(" & Ind.ToString & ")" & vFileExt
                    Exit For
                End If
            Next
        End If

        Return vRet
    End Function

    '***************************************************************************************************************************************************
    '************ višekratni upiti
    Private Function InicijalizirajTablice() As Byte
        ' The column order here is a contract with ZendaLorView. Popuni copies reader fields into
        ' these columns by index, not by name, so adding or reordering a column here or in the
        ' view must be done in both places.
        _TablicaDokumenti = New DataTable("Dokumenti")
        With _TablicaDokumenti
            With .Columns
                .Add("ID", GetType(Integer))
                .Add("IDDokument", GetType(Integer))
                .Add("VrstaDokumenta", GetType(Integer))
                .Add("StatusDokumenta", GetType(Integer))
                .Add("DatumObrade", GetType(DateTime))
                .Add(New DataColumn("NAZIV_SENDER", GetType(String)))
                .Add(New DataColumn("OIB_SENDER", GetType(String)))
                .Add(New DataColumn("MAIL_SENDER", GetType(String)))
                .Add(New DataColumn("NAZIV_PRIMATELJ", GetType(String)))
                .Add(New DataColumn("OIB_PRIMATELJ", GetType(String)))
                .Add(New DataColumn("MAIL_PRIMATELJ", GetType(String)))
                .Add(New DataColumn("BROJ_RACUNA", GetType(String)))
                .Add(New DataColumn("DATUM_RACUNA", GetType(String)))
                .Add(New DataColumn("VRIJEME_RACUNA", GetType(String)))
                .Add(New DataColumn("FILE_NAME", GetType(String)))
                .Add(New DataColumn("ElectronicID", GetType(String)))
                .Add(New DataColumn("Privitci", GetType(String)))
                .Add("DatumDokumenta", GetType(DateTime))
                '1.2
                .Add(New DataColumn("KolonaNaziv", GetType(String)))
                .Add(New DataColumn("KolonaOIB", GetType(String)))
                .Add(New DataColumn("KolonaMail", GetType(String)))
                .Add("Iznos", GetType(Decimal))
                .Add("Valuta", GetType(String))
            End With
        End With
        ' Collects (VrstaDokument, IDDokument, StatusDokument) for each document whose status
        ' ObradiAzuriranjeDokumenata changed, limited there to VrstaDokumenta 1 to 7.
        _TablicaAzurirani = New DataTable("TablicaAzurirani")
        With _TablicaAzurirani
            With .Columns
                .Add("VrstaDokument", GetType(Integer))
                .Add("IDDokument", GetType(Integer))
                .Add("StatusDokument", GetType(Integer))
            End With
        End With

        ' The IDs follow the meaning of _VrstaPregled in Popuni: -1 all, 0 rows with
        ' VrstaDokumenta above -1, 1 rows below 0.
        _TablicaVrstaPregled = New DataTable("TablicaVrstaPregled")
        With _TablicaVrstaPregled
            With .Columns
                .Add("ID", GetType(Integer))
                .Add("Naziv", GetType(String))
            End With
        End With
        With _TablicaVrstaPregled.Rows
            .Add(New Object() {-1, "Svi dokumenti"})
            .Add(New Object() {0, "Poslani dokumenti"})
            .Add(New Object() {1, "Primljeni dokumenti"})
        End With

        ' Status codes; -1 stands for no status filter, and received documents are stored with 40.
        _TablicaStatusDokumenta = New DataTable("TablicaStatusDokumenta")
        With _TablicaStatusDokumenta
            With .Columns
                .Add("ID", GetType(Integer))
                .Add("Naziv", GetType(String))
            End With
        End With
        With _TablicaStatusDokumenta.Rows
            .Add(New Object() {-1, "Svi dokumenti"})
            .Add(New Object() {10, "U pripremi"})
            .Add(New Object() {30, "Poslan"})
            .Add(New Object() {40, "Dostavljen"})
            .Add(New Object() {45, "Ispisan"})
            .Add(New Object() {50, "Neuspjelo slanje"})
            .Add(New Object() {60, "Storniran"})
        End With
        ' Negative kinds are received documents, and the download handlers store -2. The view
        ' split in Popuni lies between -1 and 0, so -1 appears among received documents, while
        ' DajDatumZadnjegPreuzimanja counts only kinds below -1.
        _TablicaVrstaDokumenta = New DataTable("TablicaVrstaDokumenta")
        With _TablicaVrstaDokumenta
            With .Columns
                .Add("ID", GetType(Integer))
                .Add("Naziv", GetType(String))
            End With
        End With
        With _TablicaVrstaDokumenta.Rows
            .Add(New Object() {-3, "Ulazni dokument - račun"})
            .Add(New Object() {-2, "Ulazni dokument"})
            .Add(New Object() {-1, "Nepoznato"})
            .Add(New Object() {0, "Ulazni račun"})
            .Add(New Object() {1, "Izlazni račun"})
            .Add(New Object() {2, "Izlazni račun (maloprodaja)"})
            .Add(New Object() {3, "Račun za primljeni predujam"})
            .Add(New Object() {4, "Ponuda"})
            .Add(New Object() {5, "Otpremnice"})
            .Add(New Object() {6, "Otpremnice (maloprodaja)"})
            .Add(New Object() {7, "Narudžbenice"})
            .Add(New Object() {8, "Izlazni dokument"})
        End With

        ' The first row, H87, is also the fallback unit code used by EDokumentPopuniMjeru.
        _TablicaQuantityCode = New DataTable("TablicaQuantityCode")
        With _TablicaQuantityCode
            With .Columns
                .Add("Code", GetType(String))
                .Add("Naziv", GetType(String))
            End With
        End With
        With _TablicaQuantityCode.Rows
            .Add(New Object() {"H87", "Komad"})
            .Add(New Object() {"PR", "Par"})
            .Add(New Object() {"GRM", "Gram"})
            .Add(New Object() {"KGM", "Kilogram"})
            .Add(New Object() {"TNE", "Tona"})
            .Add(New Object() {"MTR", "Metar"})
            .Add(New Object() {"KMT", "Kilometar"})
            .Add(New Object() {"LTR", "Litra"})
            .Add(New Object() {"MTK", "m2 (kvadratni metar)"})
            .Add(New Object() {"MTQ", "m3 (kubični metar)"})
            .Add(New Object() {"MIN", "Minuta"})
            .Add(New Object() {"HUR", "Sat"})
            .Add(New Object() {"DAY", "Dan"})
            .Add(New Object() {"MON", "Mjesec"})
            .Add(New Object() {"ANN", "Godina"})
        End With

        ' Each CategoryID appears once, so a lookup by it finds one row; E and O share scheme FRE
        ' and type ZeroRated and differ only in their names.
        _TablicaTaxType = New DataTable("TablicaTaxType")
        With _TablicaTaxType
            With .Columns
                .Add("CategoryID", GetType(String))
                .Add("CategoryName", GetType(String))
                .Add("SchemeName", GetType(String))
                .Add("SchemeTaxTypeCode", GetType(String))
                .Add("DisplayName", GetType(String))
            End With
        End With
        With _TablicaTaxType.Rows
            .Add(New Object() {"S", "PDV", "VAT", "StandardRated", "PDV"})
            .Add(New Object() {"E", "OSLOBOĐENO_POREZA", "FRE", "ZeroRated", "Oslobođeno poreza"})
            .Add(New Object() {"O", "NEOPOREZIVO", "FRE", "ZeroRated", "Neoporezivo"})
            .Add(New Object() {"B", "PPO", "VAT", "ZeroRated", "Prijenos porezne obveze"})
        End With

        ' Kolona holds the internal value and Naziv the text shown for it.
        _TablicaEANKolona = New DataTable("TablicaEANKolona")
        With _TablicaEANKolona
            With .Columns
                .Add("Kolona", GetType(String))
                .Add("Naziv", GetType(String))
            End With
        End With
        With _TablicaEANKolona.Rows
            .Add(New Object() {"Sifra", "Šifra"})
            .Add(New Object() {"Dodatno", "Dodatni podatak"})
            .Add(New Object() {"Kataloski", "Kataloški broj"})

        End With
        Return 0
    End Function


    ''' <summary>
    ''' Asks the executable for the statuses of documents in the outbox within the download window.
    ''' The previous result files are deleted first so that a stale file cannot be taken as this
    ''' run's answer; if that cleanup fails, the method returns without starting the process and
    ''' leaves DokumentOdgovor as it was.
    ''' </summary>
    Public Sub AzurirajDokumente(m_eoib As String, ByRef DokumentOdgovor As Xml.XmlDocument)

        ' Reset through the field, so no notification is raised until the success branch sets the
        ' property.
        _PreuzeoDokumente = False

        _eUserOIB = m_eoib

        If OcistiEDirektorij() Then

            Dim pProcess As Process = New Process()
            With pProcess.StartInfo
                ' Example result: -method getstatus -id U -pass P -oib O -softwareid  S
                ' -hidemessagebox -startdate yyyy-MM-ddTHH:mm:ss -enddate yyyy-MM-ddTHH:mm:ss
                ' -container outbox -outputdir "dir". The dates use a 24-hour clock, and only the
                ' output directory is quoted.
                Dim strArg As String = "-method getstatus "

                strArg = strArg & "-id " & _eUserName & " "
                strArg = strArg & "-pass " & _ePassword & " "
                strArg = strArg & "-oib " & _eUserOIB & " "
                strArg = strArg & "-softwareid  " & eSoftwareID & " "
                strArg = strArg & "-hidemessagebox "
                strArg = strArg & "-startdate " & Format(_PreuzimanjeOd, "yyyy-MM-ddTHH:mm:ss") & " "
                strArg = strArg & "-enddate " & Format(_PreuzimanjeDo, "yyyy-MM-ddTHH:mm:ss") & " "
                strArg = strArg & "-container outbox "

                strArg = strArg & "-outputdir " & """" & kOpcijeLokalno.RadniDirektorij & """"

                .WindowStyle = ProcessWindowStyle.Hidden
                .Arguments = strArg
                .FileName = zendaLorExePath
                ' With a hidden window and shell execute, the process object is still tracked, so
                ' HasExited can be polled after Start.
                .UseShellExecute = True
            End With

            pProcess.Start()
            ' Blocks the calling thread by polling HasExited in a tight loop. There is no timeout,
            ' so the method returns only after the executable exits.
            Do
            Loop While Not pProcess.HasExited

            ' data.xml is checked before response.xml, so when both exist the status data is used
            ' and any server message is ignored.
            If File.Exists(kOpcijeLokalno.RadniDirektorij & "\data.xml") Then
                DokumentOdgovor = New Xml.XmlDocument

                DokumentOdgovor.Load(kOpcijeLokalno.RadniDirektorij & "\data.xml")
                PreuzeoDokumente = True
            Else
                If File.Exists(kOpcijeLokalno.RadniDirektorij & "\response.xml") Then
                    DokumentOdgovor = New Xml.XmlDocument

                    DokumentOdgovor.Load(kOpcijeLokalno.RadniDirektorij & "\response.xml")

                    ' An empty text in the second top-level node counts as no answer. Otherwise
                    ' the JSON wrapper is stripped, so {"":{"Value":"","Messages":["Text"]}}
                    ' becomes Text, and that message is thrown as an exception for the caller to
                    ' show.
                    If DokumentOdgovor.ChildNodes(1).InnerText.Length > 0 Then
                        Throw New Exception("Poslužitelj je odgovorio :" & vbNewLine & DokumentOdgovor.ChildNodes(1).InnerText.Replace("{"""":{""Value"":"""",""Messages"":[""", "").Replace("""]}}", ""))
                    Else
                        Throw New Exception("Server nije odgovorio !")
                    End If

                Else
                    Throw New Exception("Server nije odgovorio !")
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Same run as AzurirajDokumente, but with -method receive on the inbox container. Success is
    ''' signalled by invoicearray.xml instead of data.xml, and the same response.xml handling turns
    ''' a server message into an exception.
    ''' </summary>
    Public Sub PreuzmiDokumente(m_eoib As String, ByRef DokumentOdgovor As Xml.XmlDocument)
        _PreuzeoDokumente = False
        _eUserOIB = m_eoib
        If OcistiEDirektorij() Then

            Dim pProcess As Process = New Process()
            With pProcess.StartInfo
                Dim strArg As String = "-method receive "

                strArg = strArg & "-id " & _eUserName & " "
                strArg = strArg & "-pass " & _ePassword & " "
                strArg = strArg & "-oib " & _eUserOIB & " "
                strArg = strArg & "-softwareid  " & eSoftwareID & " "
                strArg = strArg & "-hidemessagebox "
                strArg = strArg & "-startdate " & Format(_PreuzimanjeOd, "yyyy-MM-ddTHH:mm:ss") & " "
                strArg = strArg & "-enddate " & Format(_PreuzimanjeDo, "yyyy-MM-ddTHH:mm:ss") & " "
                strArg = strArg & "-container inbox "

                strArg = strArg & "-outputdir " & """" & kOpcijeLokalno.RadniDirektorij & """"

                .WindowStyle = ProcessWindowStyle.Hidden
                .Arguments = strArg
                .FileName = zendaLorExePath
                .UseShellExecute = True
            End With

            pProcess.Start()
            Do
            Loop While Not pProcess.HasExited

            ' invoicearray.xml is the file ObradiPreuzimanjeDokumenata expects, with
            ' ArrayOfInvoices as its root element.
            If File.Exists(kOpcijeLokalno.RadniDirektorij & "\invoicearray.xml") Then
                DokumentOdgovor = New Xml.XmlDocument

                DokumentOdgovor.Load(kOpcijeLokalno.RadniDirektorij & "\invoicearray.xml")
                PreuzeoDokumente = True
            Else
                If File.Exists(kOpcijeLokalno.RadniDirektorij & "\response.xml") Then
                    DokumentOdgovor = New Xml.XmlDocument

                    DokumentOdgovor.Load(kOpcijeLokalno.RadniDirektorij & "\response.xml")

                    If DokumentOdgovor.ChildNodes(1).InnerText.Length > 0 Then
                        Throw New Exception("Poslužitelj je odgovorio :" & vbNewLine & DokumentOdgovor.ChildNodes(1).InnerText.Replace("{"""":{""Value"":"""",""Messages"":[""", "").Replace("""]}}", ""))
                    Else
                        Throw New Exception("Server nije odgovorio !")
                    End If

                Else
                    Throw New Exception("Server nije odgovorio !")
                End If
            End If
        End If
    End Sub
    '1.2
    '*************************************************************************************************************************
    '******************************** statusi dokumenata *********************************************************************
    '*************************************************************************************************************************

    Public Property TablicaAzurirani() As DataTable
        Get
            Return _TablicaAzurirani
        End Get
        Set(ByVal value As DataTable)
            _TablicaAzurirani = value
            NotifyPropertyChanged("TablicaAzurirani")
        End Set
    End Property

    ''' <summary>
    ''' Applies statuses from the status XML to the list. Each child's ID is matched against the
    ''' ElectronicID of rows currently in TablicaDokumenti, so documents excluded by the current
    ''' filters are not updated at all. The new status goes to the row and to the database, and the
    ''' counter counts only database updates that changed a row. Any exception, such as a missing
    ''' root or a non-numeric ID, silently ends the run and keeps the earlier updates.
    ''' </summary>
    Public Sub ObradiAzuriranjeDokumenata(ByVal xmlDokument As Xml.XmlDocument)
        Try
            _TablicaAzurirani.Rows.Clear()
            _UkupnoPreuzetoDokumenata = 0

            Dim xmlAzurirani As Xml.XmlNode = xmlDokument.Item("ArrayOfMerRacunStatus")

            Dim IDRacun, StatusDokumenta, VrstaDokument As Integer

            For Ind = xmlAzurirani.ChildNodes.Count - 1 To 0 Step -1
                Dim xmlNode As Xml.XmlNode = xmlAzurirani.ChildNodes(Ind)
                IDRacun = CInt(xmlNode.Item("ID").InnerText)
                StatusDokumenta = CInt(xmlNode.Item("Status").InnerText)
                ' The ID passes through CInt before the text comparison, so leading zeros are
                ' dropped: an ID of 0123 only matches an ElectronicID of 123. Only a single match
                ' is used; zero or several matches are skipped.
                Dim RowaDokument() As DataRow = _TablicaDokumenti.Select("ElectronicID = '" & IDRacun.ToString & "'")
                If RowaDokument.Length = 1 Then
                    Dim RedakDokument As DataRow = RowaDokument(0)
                    RedakDokument("StatusDokumenta") = StatusDokumenta
                    ' The in-memory status is already changed, even when the database update fails
                    ' or touches no row.
                    If AzurirajStatusBaza(RedakDokument) Then
                        _UkupnoPreuzetoDokumenata += 1
                    End If

                    VrstaDokument = CInt(RedakDokument("VrstaDokumenta"))
                    ' Kinds 1 to 7 are collected, while 0, 8 and the negative received kinds are
                    ' not. Example: a status change on kind 5 adds a row, but one on kind 8 does
                    ' not.
                    If VrstaDokument > 0 And VrstaDokument < 8 Then
                        Try
                            ' Errors from adding this row are swallowed so that one bad row does
                            ' not stop the rest.
                            _TablicaAzurirani.Rows.Add(New Object() {VrstaDokument, RedakDokument("IDDokument"), RedakDokument("StatusDokumenta")})
                        Catch ex As Exception
                        End Try

                    End If
                End If
            Next
        Catch ex As Exception

        End Try
    End Sub

    '1.2 End
    Public Sub ObradiPreuzimanjeDokumenata(xmlDokument As Xml.XmlDocument)
        ' Dispatches each child of ArrayOfInvoices by element name; other names are ignored, and
        ' the Boolean results are discarded. An exception from ObradiOutgoingInvoicesData, such as
        ' a document with no usable key, is not caught here and stops the remaining children.
        _UkupnoPreuzetoDokumenata = 0
        ' The indexer returns Nothing when the root has another name, and reading ChildNodes then
        ' throws.
        Dim xmlNodeInvoices As Xml.XmlNode = xmlDokument("ArrayOfInvoices")
        For Ind = 0 To xmlNodeInvoices.ChildNodes.Count - 1
            Select Case xmlNodeInvoices.ChildNodes(Ind).Name
                Case "OutgoingDocumentsData"
                    ObradiOutgoingDocumentsData(xmlNodeInvoices.ChildNodes(Ind))
                Case "OutgoingInvoicesData"
                    ObradiOutgoingInvoicesData(xmlNodeInvoices.ChildNodes(Ind))
            End Select

        Next
    End Sub
    ''' <summary>
    ''' Stores one received general or response document unless ImaElectronicId already finds its
    ''' ElectronicID. Errors anywhere after that check are swallowed, leaving no row and possibly a
    ''' partly written folder. The result is False on every path; the number of added rows is read
    ''' from UkupnoPreuzetoDokumenata.
    ''' </summary>
    Public Function ObradiOutgoingDocumentsData(ByVal xmlNode As Xml.XmlNode) As Boolean
        If ImaElectronicId(xmlNode.Item("Receipt").Item("ElectronicID").InnerText) Then
            Return False
        Else

            Try

                Dim RedakDokument As DataRow = _TablicaDokumenti.NewRow


                ' The element name is chosen by a plain substring search of the inner XML. When
                ' neither name occurs, a message is shown and ResponseDocument is used, and if
                ' that element is missing the lookups below throw into the silent catch.
                Dim in_type As String = "GeneralDocument"
                If Not xmlNode.InnerXml.Contains(in_type) Then
                    in_type = "ResponseDocument"
                    If Not xmlNode.InnerXml.Contains(in_type) Then
                        MsgBox("Nova vrsta")
                    End If
                End If

                ' Defaults for each received row: no linked local document, kind -2 and status 40.
                RedakDokument("IDDokument") = -1
                RedakDokument("VrstaDokumenta") = -2
                RedakDokument("StatusDokumenta") = 40 'Dostavljen
                RedakDokument("DatumObrade") = Now
                RedakDokument("ElectronicID") = xmlNode("Receipt")("ElectronicID").InnerText


                ' Names and the issue date come from the first grandchild of the typed element,
                ' while the OIB, mails and document number come from the Header element.
                RedakDokument("NAZIV_SENDER") = xmlNode(in_type).FirstChild.FirstChild("cac:SenderParty")("cac:PartyLegalEntity")("cbc:RegistrationName").InnerText
                RedakDokument("OIB_SENDER") = xmlNode("Header")("Sender")("cbc:CompanyID").InnerText
                RedakDokument("MAIL_SENDER") = xmlNode("Header")("Sender")("cbc:ElectronicMail").InnerText


                RedakDokument("NAZIV_PRIMATELJ") = xmlNode(in_type).FirstChild.FirstChild("cac:ReceiverParty")("cac:PartyLegalEntity")("cbc:RegistrationName").InnerText
                RedakDokument("OIB_PRIMATELJ") = xmlNode(in_type).FirstChild.FirstChild("cac:ReceiverParty")("cac:PartyLegalEntity")("cbc:CompanyID").InnerText

                RedakDokument("MAIL_PRIMATELJ") = xmlNode("Header")("Recipient")("cbc:ElectronicMail").InnerText
                RedakDokument("BROJ_RACUNA") = xmlNode("Header")("DocumentWorkflow")("DocumentID").InnerText
                RedakDokument("DATUM_RACUNA") = xmlNode(in_type).FirstChild.FirstChild("cbc:IssueDate").InnerText
                RedakDokument("VRIJEME_RACUNA") = xmlNode(in_type).FirstChild.FirstChild("cbc:IssueTime").InnerText

                ' The folder is deleted with its contents and recreated, so a second download of
                ' the same document replaces its files instead of mixing with them.
                Dim vDirDokument As String = DajDirektorijDokumenta(RedakDokument("ElectronicID").ToString)
                If Directory.Exists(vDirDokument) Then
                    Directory.Delete(vDirDokument, True)
                End If
                Directory.CreateDirectory(vDirDokument)

                ' The characters / \ : " | ? * in the attachment name become underscores, so
                ' "a/b:c.pdf" is saved as a_b_c.pdf inside the document folder.
                RedakDokument("FILE_NAME") = vDirDokument & "/" & xmlNode(in_type).FirstChild.FirstChild("cac:Attachment").FirstChild.Attributes.GetNamedItem("filename").InnerText.Replace("/", "_").Replace("\", "_").Replace(":", "_").Replace("""", "_").Replace("|", "_").Replace("?", "_").Replace("*", "_")


                If NapraviDatoteku(xmlNode(in_type).FirstChild.FirstChild("cac:Attachment").FirstChild.InnerText, RedakDokument("FILE_NAME").ToString) Then
                    ' Only the bare file name is kept in the row and in the database; the folder
                    ' is derived again from ElectronicID when the file is needed.
                    RedakDokument("FILE_NAME") = Path.GetFileName(RedakDokument("FILE_NAME").ToString)
                    If DodajRedakRacun(RedakDokument) Then
                        ' DatumDokumenta is set only after a successful insert; DodajRedakRacun
                        ' computes its own value for the database from the same date and time
                        ' text.
                        If RedakDokument("DATUM_RACUNA").ToString.Length > 0 Then
                            RedakDokument("DatumDokumenta") = DajDatumDokumenta(RedakDokument("DATUM_RACUNA").ToString, RedakDokument("VRIJEME_RACUNA").ToString)
                        End If
                        _TablicaDokumenti.Rows.Add(RedakDokument)
                        _UkupnoPreuzetoDokumenata += 1
                    End If
                End If

            Catch ex As Exception

            End Try


        End If

        Return False
    End Function
    ''' <summary>
    ''' Joins the issue date and time text with a space and converts the result with CDate in the
    ''' current culture, or uses the date alone when the time is empty. Empty date text, or text
    ''' CDate cannot read, returns Nothing instead of throwing.
    ''' </summary>
    Private Function DajDatumDokumenta(strDatum As String, strVrijeme As String) As Nullable(Of DateTime)
        DajDatumDokumenta = Nothing
        Try
            If strDatum.Length > 0 Then
                If strVrijeme.Length > 0 Then
                    DajDatumDokumenta = CDate(strDatum & " " & strVrijeme)
                Else
                    DajDatumDokumenta = CDate(strDatum)
                End If
            End If
        Catch ex As Exception
        End Try

    End Function
    ''' <summary>
    ''' Returns String.Empty for Nothing and ToString otherwise; DBNull.Value also gives an empty
    ''' string, because its ToString is empty.
    ''' </summary>
    Private Function DajString(objekt As Object) As String
        DajString = String.Empty
        Try
            If objekt IsNot Nothing Then
                DajString = objekt.ToString
            End If
        Catch ex As Exception
        End Try
    End Function
    ''' <summary>
    ''' Decodes Base64 text and writes the bytes to the path, creating or overwriting the file.
    ''' Invalid Base64 or an I/O error is shown in a message box and gives False; for a main file
    ''' the callers then skip the database insert, while the attachment loop skips only that
    ''' attachment.
    ''' </summary>
    Private Function NapraviDatoteku(m_base64 As String, m_filename As String) As Boolean
        Try
            Dim bytes As Byte() = Convert.FromBase64String(m_base64)
            Dim fs1 As New FileStream(m_filename, FileMode.Create)
            fs1.Write(bytes, 0, bytes.Length)
            fs1.Close()
            Return True
        Catch ex As Exception
            MsgBox(ex.Message)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Builds root\IN\&lt;electronicID&gt; and refuses any ID whose full path does not lie strictly
    ''' below root\IN\. Examples: an empty ID, "." (which resolves to IN itself) and "..\x" (which
    ''' resolves beside IN) all throw, while "12345" returns root\IN\12345. The prefix test ignores
    ''' case, as Windows paths do.
    ''' </summary>
    Private Function DajDirektorijDokumenta(electronicID As String) As String
        Dim vDirektorij As String = PutDoRootDirektorija & "\IN\" & electronicID
        Dim vBaza As String = Path.GetFullPath(PutDoRootDirektorija & "\IN\")
        Dim vPuni As String = Path.GetFullPath(vDirektorij)
        If String.IsNullOrEmpty(electronicID) OrElse vPuni.Length <= vBaza.Length OrElse Not vPuni.StartsWith(vBaza, StringComparison.OrdinalIgnoreCase) Then
            Throw New Exception("Dokument nije u ispravnom formatu !!!")
        End If
        Return vDirektorij
    End Function

    ''' <summary>
    ''' Returns the ID of the partner who sent the invoice. An existing partner is looked up first
    ''' by OIB, then by name, through kGlavna.DajParametarPartneri. Only when neither lookup gives a
    ''' number is a new partner row added, and only if both a name and an OIB were found. The result
    ''' is -1 when no partner can be found or created.
    ''' </summary>
    Private Function DodajUlazniRacunDodajPartnera(xmlNode As Xml.XmlNode) As Integer
        DodajUlazniRacunDodajPartnera = -1


        ' Passing Nothing as the attachment node makes both helpers read the supplier party of the
        ' invoice itself.
        Dim vOIBPosiljatelj As String = DajOIBPosiljatelj(xmlNode, Nothing)
        Dim vNazivPosiljatelj As String = DajNazivPosiljatelj(xmlNode, Nothing)

        If String.IsNullOrEmpty(vOIBPosiljatelj) = False Then
            Dim vIDPartnerString = kGlavna.DajParametarPartneri("OIB", vOIBPosiljatelj, "ID")
            If vIDPartnerString IsNot Nothing Then
                ' Integer.TryParse writes 0 into the function result when parsing fails, so the
                ' result is set back to -1 to keep -1 as the not-found marker.
                If Integer.TryParse(vIDPartnerString, DodajUlazniRacunDodajPartnera) Then
                    Return DodajUlazniRacunDodajPartnera
                Else
                    DodajUlazniRacunDodajPartnera = -1
                End If
            End If
        End If


        If DodajUlazniRacunDodajPartnera = -1 Then
            If Not String.IsNullOrEmpty(vNazivPosiljatelj) Then
                Dim vIDPartnerString = kGlavna.DajParametarPartneri("Naziv", vNazivPosiljatelj, "ID")
                If vIDPartnerString IsNot Nothing Then
                    If Integer.TryParse(vIDPartnerString, DodajUlazniRacunDodajPartnera) Then
                        Return DodajUlazniRacunDodajPartnera
                    Else
                        DodajUlazniRacunDodajPartnera = -1
                    End If
                End If
            End If
        End If


        If DodajUlazniRacunDodajPartnera = -1 Then

            Dim vMailPosiljatelj As String = DajMailPosiljatelj(xmlNode)
            Dim vKontaktPosiljatelj As String = DajKontaktPosiljatelj(xmlNode)

            Dim vAdresaPosiljatelj As String = DajAdresaPosiljatelj(xmlNode)
            Dim vMjestoPosiljatelj As String = String.Empty
            Dim vPostaPosiljatelj As String = String.Empty
            Dim vIBANPosiljatelj As String = DajIBANPosiljatelj(xmlNode)

            ' Splits "street, post code place" into its parts. Example: "Ulica 1, 10000 Grad"
            ' gives address "Ulica 1", post code 10000 and place Grad. "Ulica 1, Grad 10000" gives
            ' the same, because a non-numeric first token becomes the place and the second token
            ' is then tried as the number. Only the first two tokens after the comma are read, and
            ' a single token such as "Grad" sets neither field.
            If vAdresaPosiljatelj.Length > 0 Then
                Dim vAdresaPosiljateljSplit As String() = vAdresaPosiljatelj.Split(",")
                If vAdresaPosiljateljSplit.Length > 0 Then
                    vAdresaPosiljatelj = vAdresaPosiljateljSplit(0).Trim
                    If vAdresaPosiljateljSplit.Length > 1 Then
                        Dim vMjestoPosiljateljString As String() = vAdresaPosiljateljSplit(1).Trim.Split(" ")
                        Dim vMjestoPosiljateljInt As Integer
                        If vMjestoPosiljateljString.Length > 1 Then
                            If vMjestoPosiljateljString(0).Trim.Length > 0 Then
                                ' The post code is stored as the parsed integer, so a leading zero
                                ' is lost: "01000" becomes "1000".
                                If Integer.TryParse(vMjestoPosiljateljString(0).Trim, vMjestoPosiljateljInt) Then
                                    vPostaPosiljatelj = vMjestoPosiljateljInt.ToString
                                Else
                                    vMjestoPosiljatelj = vMjestoPosiljateljString(0).Trim
                                End If
                                If vMjestoPosiljateljString(1).Trim.Length > 0 Then
                                    If String.IsNullOrEmpty(vPostaPosiljatelj) = False AndAlso vPostaPosiljatelj.Length > 0 Then
                                        vMjestoPosiljatelj = vMjestoPosiljateljString(1).Trim
                                    Else
                                        If Integer.TryParse(vMjestoPosiljateljString(1).Trim, vMjestoPosiljateljInt) Then
                                            vPostaPosiljatelj = vMjestoPosiljateljInt.ToString
                                        Else
                                            vMjestoPosiljatelj = vMjestoPosiljateljString(1).Trim
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                Else
                    vAdresaPosiljatelj = vAdresaPosiljatelj
                End If
            End If

            ' A new partner is created only when both a name and an OIB are present; otherwise the
            ' result stays -1.
            If vNazivPosiljatelj.Length > 0 AndAlso vOIBPosiljatelj.Length > 0 Then

                If String.IsNullOrEmpty(vMailPosiljatelj) Then
                    vMailPosiljatelj = String.Empty
                End If
                If String.IsNullOrEmpty(vAdresaPosiljatelj) Then
                    vAdresaPosiljatelj = String.Empty
                End If
                If String.IsNullOrEmpty(vMjestoPosiljatelj) Then
                    vMjestoPosiljatelj = String.Empty
                End If
                If String.IsNullOrEmpty(vPostaPosiljatelj) Then
                    vPostaPosiljatelj = String.Empty
                End If
                If String.IsNullOrEmpty(vKontaktPosiljatelj) Then
                    vKontaktPosiljatelj = String.Empty
                End If
                If String.IsNullOrEmpty(vIBANPosiljatelj) Then
                    vIBANPosiljatelj = String.Empty
                End If

                kGlavna.Popunjavam = False
                Dim vNoviRedak As DataRow = kGlavna.TablaPartneri.NewRow
                vNoviRedak("Naziv") = vNazivPosiljatelj
                vNoviRedak("Adresa") = vAdresaPosiljatelj
                vNoviRedak("Mjesto") = vMjestoPosiljatelj
                vNoviRedak("Posta") = vPostaPosiljatelj
                vNoviRedak("Kontakt") = vKontaktPosiljatelj
                vNoviRedak("OIB") = vOIBPosiljatelj
                vNoviRedak("IBAN") = vIBANPosiljatelj
                vNoviRedak("Mail") = vMailPosiljatelj
                vNoviRedak("EracunMail") = vMailPosiljatelj
                vNoviRedak("GDRP") = 0
                vNoviRedak("Aktivan") = 1

                ' The new ID is read right after Rows.Add, so this relies on the partner table
                ' filling its ID column by the time the row is added.
                kGlavna.TablaPartneri.Rows.Add(vNoviRedak)

                If vKontaktPosiljatelj.Length > 0 Then
                    ' When a contact name was found, a contact entry with that name and the sender
                    ' mail is built for the new partner ID.
                    Dim vNoviKontakt As New Baza.KlasaKontakti
                    vNoviKontakt.IDPartner = CInt(vNoviRedak("ID"))
                    vNoviKontakt.TablicaKontakti.Rows.Add(New Object() {Nothing, vKontaktPosiljatelj, vMailPosiljatelj, String.Empty})
                End If

                DodajUlazniRacunDodajPartnera = CInt(vNoviRedak("ID"))

            End If
        End If
        Return DodajUlazniRacunDodajPartnera

    End Function
    ''' <summary>
    ''' Fills one article row of an incoming invoice from a cac:InvoiceLine. The product code links
    ''' a local article for defaults, the unit comes from that article or from the unitCode
    ''' attribute, and price, discount, amount and tax are parsed with the invariant culture. Totals
    ''' are derived from those values, and the line number comes from cbc:ID. It returns True on
    ''' every path that does not throw; a missing required element or a zero quantity raises an
    ''' exception to the caller.
    ''' </summary>
    Private Function PopuniRedakUlazniRacun(xmlLineNode As Xml.XmlNode, redakArtikal As DataRow) As Boolean
        Dim m_sifra As String = String.Empty

        ' With ?. a missing identification element yields Nothing, and Nothing > 0 is Nothing,
        ' which If treats as False, so the next source is tried.
        If xmlLineNode("cac:Item")("cac:AdditionalItemIdentification")?("cbc:ID")?.InnerText.Trim.Length > 0 Then
            m_sifra = xmlLineNode("cac:Item")("cac:AdditionalItemIdentification")("cbc:ID").InnerText.Trim
        ElseIf xmlLineNode("cac:Item")("cac:SellersItemIdentification")?("cbc:ID")?.InnerText.Trim.Length > 0 Then
            m_sifra = xmlLineNode("cac:Item")("cac:SellersItemIdentification")("cbc:ID").InnerText.Trim
        End If
        Dim red_arti() As DataRow
        Dim m_id_artikl As Integer
        Dim m_UnitCode As String = String.Empty

        If m_sifra.Length > 0 Then
            redakArtikal("Sifra") = m_sifra
            ' The code is matched exactly after single quotes are doubled; only a single match
            ' copies the article's unit, group, tax, warehouse and prices.
            red_arti = kGlavna.TablaArtikli.Select("Sifra ='" & m_sifra.Replace("'", "''") & "'")
            If red_arti.Length = 1 Then

                m_id_artikl = CInt(red_arti(0)("ID"))

                redakArtikal("ID_Artikla") = m_id_artikl
                redakArtikal("Mjera") = red_arti(0)("IDMjera")
                redakArtikal("Grupa") = red_arti(0)("IDGrupa")
                redakArtikal("TBP") = red_arti(0)("IDPorez")
                redakArtikal("IDSkladiste") = red_arti(0)("IDSkladiste")
                redakArtikal("Cijena") = red_arti(0)("Cijena")
                redakArtikal("MaloprodajnaCijena") = red_arti(0)("MaloprodajnaCijena")
            Else
                ' Without a single match the article ID is 0, the default value of m_id_artikl.
                redakArtikal("ID_Artikla") = m_id_artikl
            End If
        End If

        redakArtikal("Naziv") = xmlLineNode("cac:Item")("cbc:Name")?.InnerText
        redakArtikal("Dodatno") = xmlLineNode("cac:Item")("cbc:Description")?.InnerText

        ' Invariant parsing means the XML must use a point as the decimal separator, as in "2.5".
        redakArtikal("Kolicina") = Decimal.Parse(xmlLineNode("cbc:InvoicedQuantity").InnerText, CultureInfo.InvariantCulture.NumberFormat)
        ' The unit from the XML is used only when no matched article supplied one; the first unit
        ' whose XMLOznaka equals unitCode is taken.
        If redakArtikal("Mjera").ToString.Length = 0 Then
            m_UnitCode = xmlLineNode("cbc:InvoicedQuantity").Attributes("unitCode")?.InnerText
            If m_UnitCode.Length > 0 Then
                red_arti = kGlavna.TablaMjere.Select("XMLOznaka = '" & m_UnitCode & "'")
                If red_arti.Length > 0 Then
                    redakArtikal("Mjera") = red_arti(0)("ID")

                End If
            End If
        End If

        ' Example: a price of 2.50 and a quantity of 4 give KupovnaUkupno 10.00, which is also the
        ' base for the discount percentage.
        redakArtikal("Kupovna") = Decimal.Parse(xmlLineNode("cac:Price")("cbc:PriceAmount")?.InnerText, CultureInfo.InvariantCulture.NumberFormat)
        redakArtikal("KupovnaUkupno") = CDec(redakArtikal("Kupovna")) * CDec(redakArtikal("Kolicina"))
        redakArtikal("Rabat") = 0
        redakArtikal("RabatPosto") = 0
        redakArtikal("RabatUkupno") = 0
        redakArtikal("Ovisni") = 0
        redakArtikal("IznosSkonto") = redakArtikal("KupovnaUkupno")
        If Not xmlLineNode("cac:AllowanceCharge") Is Nothing Then
            redakArtikal("Skonto") = Decimal.Parse(xmlLineNode("cac:AllowanceCharge")("cbc:Amount")?.InnerText, CultureInfo.InvariantCulture.NumberFormat)
            If Decimal.Compare(CDec(redakArtikal("Skonto")), 0) = 0 Then
                redakArtikal("SkontoPosto") = 0
            Else
                If Not xmlLineNode("cac:AllowanceCharge")("cbc:MultiplierFactorNumeric")?.InnerText Is Nothing Then
                    ' A factor of 0.1 in the XML becomes a SkontoPosto of 10.
                    redakArtikal("SkontoPosto") = Decimal.Parse(xmlLineNode("cac:AllowanceCharge")("cbc:MultiplierFactorNumeric")?.InnerText, CultureInfo.InvariantCulture.NumberFormat) * 100
                Else

                    ' Without a factor the percentage is derived: Skonto 1.00 on IznosSkonto 10.00
                    ' gives 1.00 / (10.00 / 100) = 10.00.
                    redakArtikal("SkontoPosto") = Math.Round(CDec(redakArtikal("Skonto")) / (CDec(redakArtikal("IznosSkonto")) / 100), 2)
                End If
            End If
        Else
            redakArtikal("Skonto") = 0
            redakArtikal("SkontoPosto") = 0
        End If
        redakArtikal("Iznos") = Decimal.Parse(xmlLineNode("cbc:LineExtensionAmount").InnerText, CultureInfo.InvariantCulture.NumberFormat)
        ' The net unit price is the line amount divided by the quantity, rounded half away from
        ' zero: 1.00 over 8 is 0.125, which gives 0.13. A quantity of 0 makes the decimal division
        ' throw.
        redakArtikal("nabCijena") = Math.Round(CDec(redakArtikal("Iznos")) / CDec(redakArtikal("Kolicina")), 2, MidpointRounding.AwayFromZero)
        If Not xmlLineNode("cac:TaxTotal") Is Nothing Then
            redakArtikal("PorezNabava") = Decimal.Parse(xmlLineNode("cac:TaxTotal")("cbc:TaxAmount")?.InnerText, CultureInfo.InvariantCulture.NumberFormat)
            redakArtikal("PorezStopaNabava") = Decimal.Parse(xmlLineNode("cac:TaxTotal")("cac:TaxSubtotal")("cac:TaxCategory")("cbc:Percent")?.InnerText, CultureInfo.InvariantCulture.NumberFormat)
            ' Formatting the rate with the invariant culture keeps a point as the decimal
            ' separator, which the DataTable filter expression requires; 13.5 becomes "13.5". Only
            ' a single tax row matching both the category code and the rate is linked.
            red_arti = kGlavna.TablaPorezi.Select("XMLOznaka = '" & xmlLineNode("cac:TaxTotal")("cac:TaxSubtotal")("cac:TaxCategory")("cbc:ID").InnerText & "' AND StopaUkupno = " & CDec(redakArtikal("PorezStopaNabava")).ToString("G", CultureInfo.InvariantCulture))
            If red_arti.Length = 1 Then
                redakArtikal("TBPNabava") = red_arti(0)("ID")
            End If
        End If

        ' UkupnoNabava adds the line tax to the net line amount, for example 10.00 + 2.50 = 12.50.
        redakArtikal("UkupnoNabava") = CDec(redakArtikal("Iznos")) + CDec(redakArtikal("PorezNabava"))

        ' Cijena is filled only from a matched article, so the sale total is set only for linked
        ' lines, for example Cijena 3.00 times 4 gives 12.00.
        If redakArtikal("Cijena").ToString.Length > 0 Then
            redakArtikal("Ukupno") = Math.Round(CDec(redakArtikal("Cijena")) * CDec(redakArtikal("Kolicina")), 2)
        End If

        ' The XML line number is kept as rbr; AutoIncrement on that column is turned off before
        ' any line is added, so this value is not replaced.
        redakArtikal("rbr") = CInt(xmlLineNode("cbc:ID").InnerText)

        Return True
    End Function
    ''' <summary>
    ''' Builds an incoming invoice object from a received OutgoingInvoicesData node. When the XML
    ''' has its own ElectronicID, it must equal inElectronicId or an exception is thrown. Header
    ''' fields come from the Daj helpers and the lines from every cac:InvoiceLine. The main
    ''' attachment written during the download is linked when it is still on disk. Mjenjam is True
    ''' while the tables are filled and is cleared before the totals are calculated.
    ''' </summary>
    Public Function DodajUlazniRacun(xmlNode As Xml.XmlNode, inElectronicId As String) As Baza.NovaUFaktura
        Dim vElectronicId As String

        If Not xmlNode("OutgoingInvoice")?("ElectronicID") Is Nothing Then
            vElectronicId = xmlNode("OutgoingInvoice")("ElectronicID").InnerText
            If inElectronicId <> vElectronicId Then
                Throw New Exception("Dokument ElectronicID i ElectronicID u xml datoteci nisu isti !!!")
            End If
        End If
        ' The partner is found or created before the invoice is built, so a new partner row exists
        ' in the partner table even if a later step throws.
        Dim vIDPartner As Integer = DodajUlazniRacunDodajPartnera(xmlNode)

        If String.IsNullOrEmpty(vElectronicId) Then
            vElectronicId = DajOIBPosiljatelj(xmlNode, xmlNodeAtt) & DajBrojRacuna(xmlNode, xmlNodeAtt)
        End If

        ' Datum joins the date and time text and converts the result with CDate, so an empty or
        ' unreadable date throws here. BrojDobavljaca uses the shared xmlNodeAtt field as its
        ' fallback source.
        Dim vNovaUFaktura As New Baza.NovaUFaktura With {.Datum = CDate(DajDatumRacuna(xmlNode, Nothing) & " " & DajVrijemeRacuna(xmlNode, Nothing)),
            .Model = DajModelPlacanja(xmlNode),
            .PozivNaBroj = DajPozivNaBroj(xmlNode),
            .PartnerID = vIDPartner,
            .BrojDobavljaca = DajBrojRacuna(xmlNode, xmlNodeAtt),
            .ElectronicID = inElectronicId,
            .Mjenjam = True}
        vNovaUFaktura.TablaArtikli.Columns("rbr").AutoIncrement = False

        ' Only direct children named cac:InvoiceLine become lines; every other child of the
        ' invoice is skipped.
        For Each xmlNodeInvoiceEnvelope As Xml.XmlNode In xmlNode("OutgoingInvoice")("InvoiceEnvelope")("Invoice").ChildNodes
            If xmlNodeInvoiceEnvelope.Name = "cac:InvoiceLine" Then
                Dim vNoviRedak As DataRow = vNovaUFaktura.TablaArtikli.NewRow
                If PopuniRedakUlazniRacun(xmlNodeInvoiceEnvelope, vNoviRedak) Then
                    vNovaUFaktura.TablaArtikli.Rows.Add(vNoviRedak)
                End If
            End If
        Next

        ' The path repeats the sanitizing used when the file was saved, so it names the same file
        ' in IN\<ElectronicID>.
        Dim vFileName As String = DajDirektorijDokumenta(inElectronicId) & "\" & xmlNode("OutgoingInvoice")("AttachedDocumentEnvelope").FirstChild("cac:Attachment")("cbc:EmbeddedDocumentBinaryObject").Attributes("filename").InnerText.Replace("/", "_").Replace("\", "_").Replace(":", "_").Replace("""", "_").Replace("|", "_").Replace("?", "_").Replace("*", "_")
        If File.Exists(vFileName) Then
            ' The attachment row holds no ID, the bare name and the full path.
            vNovaUFaktura.TablicaDatoteke.Rows.Add(New Object() {Nothing, Path.GetFileName(vFileName), vFileName})
        End If

        vNovaUFaktura.Mjenjam = False

        vNovaUFaktura.TablaArtikliCalculate()

        Return vNovaUFaktura

    End Function
    ''' <summary>
    ''' Stores one received invoice. The key is the envelope's ElectronicID or, without one, a value
    ''' built from the sender and invoice data; an empty key throws, and a key already in the
    ''' database returns False without changes. Otherwise the main file, any extra attachments and a
    ''' copy of the invoice XML are written under IN\&lt;key&gt;, then the database row is inserted
    ''' and appended to the list. The result is False on every path; added rows are counted in
    ''' UkupnoPreuzetoDokumenata.
    ''' </summary>
    Public Function ObradiOutgoingInvoicesData(ByVal xmlNode As Xml.XmlNode) As Boolean
        ''--------------------------------
        ' OutgoingInvoicesData
        ''--------------------------------

        Dim strElectronicId As String = xmlNode("OutgoingInvoice")("ElectronicID")?.InnerText
        If String.IsNullOrEmpty(strElectronicId) Then
            ' The fallback key reads this document's attachment envelope. Example: OIB A, number
            ' 7-1-1 and date D give the key "A7-1-1D".
            xmlNodeAtt = xmlNode("OutgoingInvoice")("AttachedDocumentEnvelope")?("AttachedDocument")
            strElectronicId = DajOIBPosiljatelj(xmlNode, xmlNodeAtt) & DajBrojRacuna(xmlNode, xmlNodeAtt) & DajDatumRacuna(xmlNode, xmlNodeAtt)
        End If
        If strElectronicId.Length = 0 Then Throw New Exception("Dokument nije u ispravnom formatu !!!")
        If ImaElectronicId(strElectronicId) Then
            Return False
        Else

            Dim RedakDokument As DataRow = _TablicaDokumenti.NewRow

            Dim in_type As String = "OutgoingInvoicesData"
            ' The node name is compared, and a message is shown only when it differs and the XML
            ' has no ResponseDocument; processing continues either way.
            If xmlNode.Name <> in_type Then
                in_type = "ResponseDocument"
                If Not xmlNode.InnerXml.Contains(in_type) Then
                    MsgBox("Nova vrsta")
                End If
            End If

            RedakDokument("IDDokument") = -1
            RedakDokument("VrstaDokumenta") = -2
            RedakDokument("StatusDokumenta") = 40 'Dostavljen
            RedakDokument("DatumObrade") = Now
            ' Unlike the fallback lookup above, this one has no ?., so a node without
            ' AttachedDocumentEnvelope ends the method with an exception.
            xmlNodeAtt = xmlNode("OutgoingInvoice")("AttachedDocumentEnvelope")("AttachedDocument")
            RedakDokument("ElectronicID") = strElectronicId

            RedakDokument("NAZIV_SENDER") = DajNazivPosiljatelj(xmlNode, xmlNodeAtt)
            RedakDokument("OIB_SENDER") = DajOIBPosiljatelj(xmlNode, xmlNodeAtt)

            RedakDokument("MAIL_SENDER") = DajMailPosiljatelj(xmlNode)
            ' The Kolona columns used by the Popuni filters hold the sender here, so for received
            ' invoices the name, OIB and mail filters search the sender.
            RedakDokument("KolonaNaziv") = RedakDokument("NAZIV_SENDER")
            RedakDokument("KolonaOIB") = RedakDokument("OIB_SENDER")
            RedakDokument("KolonaMail") = RedakDokument("MAIL_SENDER")

            RedakDokument("NAZIV_PRIMATELJ") = DajNazivPrimatelj(xmlNode, xmlNodeAtt)
            RedakDokument("OIB_PRIMATELJ") = DajOIBPrimatelj(xmlNode, xmlNodeAtt)

            RedakDokument("MAIL_PRIMATELJ") = DajMailPrimatelj(xmlNode, xmlNodeAtt)
            RedakDokument("BROJ_RACUNA") = DajBrojRacuna(xmlNode, xmlNodeAtt)
            RedakDokument("DATUM_RACUNA") = DajDatumRacuna(xmlNode, xmlNodeAtt)
            RedakDokument("VRIJEME_RACUNA") = DajVrijemeRacuna(xmlNode, xmlNodeAtt)
            ' The payable amount is parsed with the invariant culture, and its currencyID
            ' attribute becomes Valuta; a missing amount or attribute throws.
            RedakDokument("Iznos") = Decimal.Parse(xmlNode("OutgoingInvoice")("InvoiceEnvelope")("Invoice")("cac:LegalMonetaryTotal").Item("cbc:PayableAmount").InnerText, CultureInfo.InvariantCulture.NumberFormat)
            RedakDokument("Valuta") = xmlNode("OutgoingInvoice")("InvoiceEnvelope")("Invoice")("cac:LegalMonetaryTotal").Item("cbc:PayableAmount").Attributes("currencyID").Value

            Dim vFileName As String = DajFileName(xmlNodeAtt)
            ' Without a main attachment name, no folder or file is written and no database or list
            ' row is added.
            If vFileName.Length > 0 Then
                Dim vDirDokument As String = DajDirektorijDokumenta(RedakDokument("ElectronicID").ToString)
                If Directory.Exists(vDirDokument) Then
                    Directory.Delete(vDirDokument, True)
                End If
                Directory.CreateDirectory(vDirDokument)

                vFileName = vDirDokument & "\" & vFileName.Replace("/", "_").Replace("\", "_").Replace(":", "_").Replace("""", "_").Replace("|", "_").Replace("?", "_").Replace("*", "_")

                RedakDokument("FILE_NAME") = vFileName
                If NapraviDatoteku(xmlNodeAtt("cac:Attachment").FirstChild.InnerText, RedakDokument("FILE_NAME").ToString) Then
                    RedakDokument("FILE_NAME") = Path.GetFileName(RedakDokument("FILE_NAME").ToString)
                    Dim strPrivitci As String = String.Empty
                    ' Siblings of AttachedDocument after the first are treated as extra
                    ' attachments and saved in the ATT subfolder.
                    If xmlNodeAtt.ParentNode.ChildNodes.Count > 1 Then

                        Directory.CreateDirectory(vDirDokument & "\ATT")
                        'privici
                        For Ind = 1 To xmlNodeAtt.ParentNode.ChildNodes.Count - 1
                            vFileName = DajFileName(xmlNodeAtt.ParentNode.ChildNodes(Ind))
                            If vFileName.Length > 0 Then
                                ' provjeriFIleName keeps equal names apart, so a second x.pdf is
                                ' saved as x(1).pdf.
                                vFileName = provjeriFIleName(vDirDokument & "\ATT\" & vFileName.Replace("/", "_").Replace("\", "_").Replace(":", "_").Replace("""", "_").Replace("|", "_").Replace("?", "_").Replace("*", "_"))

                                If NapraviDatoteku(xmlNodeAtt.ParentNode.ChildNodes(Ind)("cac:Attachment").FirstChild.InnerText, vFileName) Then
                                    ' Saved names are joined with semicolons, as in
                                    ' "a.pdf;x(1).pdf", and stored in Privitci; attachments that
                                    ' fail to save are left out.
                                    If strPrivitci.Length > 0 Then
                                        strPrivitci &= ";" & Path.GetFileName(vFileName)
                                    Else
                                        strPrivitci = Path.GetFileName(vFileName)
                                    End If
                                End If
                            End If
                        Next
                        RedakDokument("Privitci") = strPrivitci

                    End If

                    ' The invoice node is reloaded with an XML declaration in front and saved as
                    ' OutgoingInvoice.xml in the document folder.
                    Dim strXML As String = "<?xml version=""1.0"" encoding=""UTF-8""?>" & vbNewLine & xmlNode.OuterXml
                    Dim xmlOut As New Xml.XmlDocument
                    xmlOut.LoadXml(strXML)
                    xmlOut.Save(vDirDokument & "\OutgoingInvoice.xml")

                    ' Files already written stay on disk when the insert fails; the row is
                    ' appended to the list only after the database has accepted it.
                    If DodajRedakRacun(RedakDokument) Then
                        If RedakDokument("DATUM_RACUNA").ToString.Length > 0 Then
                            RedakDokument("DatumDokumenta") = DajDatumDokumenta(RedakDokument("DATUM_RACUNA").ToString, RedakDokument("VRIJEME_RACUNA").ToString)
                        End If
                        _TablicaDokumenti.Rows.Add(RedakDokument)
                        _UkupnoPreuzetoDokumenata += 1
                    End If

                End If
            End If

            Return False
        End If

    End Function
    ''' <summary>
    ''' Takes the receiver OIB from the attachment's ReceiverParty first, then from the invoice's
    ''' AccountingCustomerParty. A Nothing attachment node throws on the first test, and the catch
    ''' returns an empty string without trying the invoice.
    ''' </summary>
    Private Function DajOIBPrimatelj(xmlNode As Xml.XmlNode, xmlNodeAtt1 As Xml.XmlNode) As String
        DajOIBPrimatelj = String.Empty
        Try
            If Not xmlNodeAtt1("cac:ReceiverParty")("cac:PartyLegalEntity")("cbc:CompanyID") Is Nothing Then
                DajOIBPrimatelj = xmlNodeAtt1("cac:ReceiverParty")("cac:PartyLegalEntity")("cbc:CompanyID").InnerText
            ElseIf Not xmlNode("OutgoingInvoice")("InvoiceEnvelope")("Invoice")("cac:AccountingCustomerParty") Is Nothing Then

                If Not xmlNode("OutgoingInvoice")("InvoiceEnvelope")("Invoice")("cac:AccountingCustomerParty")("cac:Party")("cac:PartyLegalEntity")("cbc:CompanyID") Is Nothing Then
                    DajOIBPrimatelj = xmlNode("OutgoingInvoice")("InvoiceEnvelope")("Invoice")("cac:AccountingCustomerParty")("cac:Party")("cac:PartyLegalEntity")("cbc:CompanyID").InnerText
                Else
                    DajOIBPrimatelj = String.Empty
                End If
            End If
        Catch ex As Exception
            DajOIBPrimatelj = String.Empty
        End Try
    End Function
    ''' <summary>
    ''' Same order as DajOIBPrimatelj but for the sender; here a Nothing attachment node is tested
    ''' first, so the invoice's AccountingSupplierParty is still used.
    ''' </summary>
    Private Function DajOIBPosiljatelj(xmlNode As Xml.XmlNode, xmlNodeAtt1 As Xml.XmlNode) As String
        DajOIBPosiljatelj = String.Empty
        Try
            If xmlNodeAtt1 IsNot Nothing AndAlso Not xmlNodeAtt1("cac:SenderParty")("cac:PartyLegalEntity")("cbc:CompanyID") Is Nothing Then
                DajOIBPosiljatelj = xmlNodeAtt1("cac:SenderParty")("cac:PartyLegalEntity")("cbc:CompanyID").InnerText
            ElseIf Not xmlNode("OutgoingInvoice")("InvoiceEnvelope")("Invoice")("cac:AccountingSupplierParty") Is Nothing Then
                If Not xmlNode("OutgoingInvoice")("InvoiceEnvelope")("Invoice")("cac:AccountingSupplierParty")("cac:Party")("cac:PartyLegalEntity")("cbc:CompanyID") Is Nothing Then
                    DajOIBPosiljatelj = xmlNode("OutgoingInvoice")("InvoiceEnvelope")("Invoice")("cac:AccountingSupplierParty")("cac:Party")("cac:PartyLegalEntity")("cbc:CompanyID").InnerText
                Else
                    DajOIBPosiljatelj = String.Empty
                End If
            End If
        Catch ex As Exception
            DajOIBPosiljatelj = String.Empty
        End Try
    End Function
    ''' <summary>
    ''' The invoice fallback takes the text of the first child of cac:PartyName rather than
    ''' RegistrationName; any missing step returns an empty string.
    ''' </summary>
    Private Function DajNazivPosiljatelj(xmlNode As Xml.XmlNode, xmlNodeAtt1 As Xml.XmlNode) As String
        DajNazivPosiljatelj = String.Empty
        Try
            If xmlNodeAtt1 IsNot Nothing AndAlso Not xmlNodeAtt1("cac:SenderParty")("cac:PartyLegalEntity")("cbc:RegistrationName") Is Nothing Then
                DajNazivPosiljatelj = xmlNodeAtt1("cac:SenderParty")("cac:PartyLegalEntity")("cbc:RegistrationName").InnerText
            ElseIf Not xmlNode("OutgoingInvoice")("InvoiceEnvelope")("Invoice")("cac:AccountingSupplierParty")("cac:Party") Is Nothing Then
                If Not xmlNode("OutgoingInvoice")("InvoiceEnvelope")("Invoice")("cac:AccountingSupplierParty")("cac:Party")("cac:PartyName") Is Nothing Then
                    DajNazivPosiljatelj = xmlNode("OutgoingInvoice")("InvoiceEnvelope")("Invoice")("cac:AccountingSupplierParty")("cac:Party")("cac:PartyName").FirstChild.InnerText
                Else
                    DajNazivPosiljatelj = String.Empty
                End If
            End If
        Catch ex As Exception
            DajNazivPosiljatelj = String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Reads the first child of the supplier's first cac:AddressLine; DodajUlazniRacunDodajPartnera
    ''' then splits this text at the comma.
    ''' </summary>
    Private Function DajAdresaPosiljatelj(xmlNode As Xml.XmlNode) As String
        DajAdresaPosiljatelj = String.Empty
        Try
            If Not xmlNode("OutgoingInvoice")("InvoiceEnvelope")("Invoice")("cac:AccountingSupplierParty") Is Nothing Then
                If Not xmlNode("OutgoingInvoice")("InvoiceEnvelope")("Invoice")("cac:AccountingSupplierParty")("cac:Party")("cac:PostalAddress")("cac:AddressLine").FirstChild Is Nothing Then
                    DajAdresaPosiljatelj = xmlNode("OutgoingInvoice")("InvoiceEnvelope")("Invoice")("cac:AccountingSupplierParty")("cac:Party")("cac:PostalAddress")("cac:AddressLine").FirstChild.InnerText
                Else
                    DajAdresaPosiljatelj = String.Empty
                End If
            End If
        Catch ex As Exception
            DajAdresaPosiljatelj = String.Empty
        End Try
    End Function
    ''' <summary>
    ''' Payment due date text from the first cac:PaymentMeans; a missing element on the path throws,
    ''' and the catch returns an empty string.
    ''' </summary>
    Private Function DajDatumPlacanja(xmlNode As Xml.XmlNode) As String
        DajDatumPlacanja = String.Empty
        Try
            DajDatumPlacanja = xmlNode("OutgoingInvoice")("InvoiceEnvelope")("Invoice")("cac:PaymentMeans")("cbc:PaymentDueDate").InnerText
        Catch ex As Exception
            DajDatumPlacanja = String.Empty
        End Try
    End Function
    ''' <summary>
    ''' Reads cbc:PaymentID as the payment model, with an empty string when any element is missing.
    ''' </summary>
    Private Function DajModelPlacanja(xmlNode As Xml.XmlNode) As String
        DajModelPlacanja = String.Empty
        Try
            DajModelPlacanja = xmlNode("OutgoingInvoice")("InvoiceEnvelope")("Invoice")("cac:PaymentMeans")("cbc:PaymentID").InnerText
        Catch ex As Exception
            DajModelPlacanja = String.Empty
        End Try
    End Function
    ''' <summary>
    ''' Reads cbc:InstructionID; when the lookup throws, the empty initial value stands because the
    ''' catch leaves it unchanged.
    ''' </summary>
    Private Function DajPozivNaBroj(xmlNode As Xml.XmlNode) As String
        DajPozivNaBroj = String.Empty
        Try
            DajPozivNaBroj = xmlNode("OutgoingInvoice")("InvoiceEnvelope")("Invoice")("cac:PaymentMeans")("cbc:InstructionID").InnerText
        Catch ex As Exception
        End Try
    End Function
    ''' <summary>
    ''' Reads the payee account ID of the first cac:PaymentMeans, with an empty string when any
    ''' element is missing.
    ''' </summary>
    Private Function DajIBANPosiljatelj(xmlNode As Xml.XmlNode) As String
        DajIBANPosiljatelj = String.Empty
        Try
            DajIBANPosiljatelj = xmlNode("OutgoingInvoice")("InvoiceEnvelope")("Invoice")("cac:PaymentMeans")("cac:PayeeFinancialAccount")("cbc:ID").InnerText

        Catch ex As Exception
            DajIBANPosiljatelj = String.Empty
        End Try
    End Function
    ''' <summary>
    ''' Receiver name from the attachment first. The invoice fallback reads cac:PartyName directly
    ''' under AccountingCustomerParty, one level higher than the supplier lookup. A Nothing
    ''' attachment node gives an empty string, as in DajOIBPrimatelj.
    ''' </summary>
    Private Function DajNazivPrimatelj(xmlNode As Xml.XmlNode, xmlNodeAtt1 As Xml.XmlNode) As String
        DajNazivPrimatelj = String.Empty
        Try
            If Not xmlNodeAtt1("cac:ReceiverParty")("cac:PartyLegalEntity")("cbc:RegistrationName") Is Nothing Then
                DajNazivPrimatelj = xmlNodeAtt1("cac:ReceiverParty")("cac:PartyLegalEntity")("cbc:RegistrationName").InnerText
            ElseIf Not xmlNode("OutgoingInvoice")("InvoiceEnvelope")("Invoice")("cac:AccountingCustomerParty") Is Nothing Then
                If Not xmlNode("OutgoingInvoice")("InvoiceEnvelope")("Invoice")("cac:AccountingCustomerParty")("cac:PartyName").FirstChild Is Nothing Then
                    DajNazivPrimatelj = xmlNode("OutgoingInvoice")("InvoiceEnvelope")("Invoice")("cac:AccountingCustomerParty")("cac:PartyName").FirstChild.InnerText
                Else
                    DajNazivPrimatelj = String.Empty
                End If
            End If
        Catch ex As Exception
            DajNazivPrimatelj = String.Empty
        End Try
    End Function
    ''' <summary>
    ''' Reads only the invoice, not the attachment: the Party/Contact mail first, then the
    ''' AccountingContact mail.
    ''' </summary>
    Private Function DajMailPrimatelj(xmlNode As Xml.XmlNode, xmlNodeAtt1 As Xml.XmlNode) As String
        DajMailPrimatelj = String.Empty
        Try
            If Not xmlNode("OutgoingInvoice")("InvoiceEnvelope")("Invoice")("cac:AccountingCustomerParty") Is Nothing Then
                If Not xmlNode("OutgoingInvoice")("InvoiceEnvelope")("Invoice")("cac:AccountingCustomerParty")("cac:Party")("cac:Contact")("cbc:ElectronicMail") Is Nothing Then
                    DajMailPrimatelj = xmlNode("OutgoingInvoice")("InvoiceEnvelope")("Invoice")("cac:AccountingCustomerParty")("cac:Party")("cac:Contact")("cbc:ElectronicMail").InnerText
                ElseIf Not xmlNode("OutgoingInvoice")("InvoiceEnvelope")("Invoice")("cac:AccountingCustomerParty")("cac:AccountingContact")("cbc:ElectronicMail") Is Nothing Then
                    DajMailPrimatelj = xmlNode("OutgoingInvoice")("InvoiceEnvelope")("Invoice")("cac:AccountingCustomerParty")("cac:AccountingContact")("cbc:ElectronicMail").InnerText
                Else
                    DajMailPrimatelj = String.Empty
                End If
            Else
                DajMailPrimatelj = String.Empty
            End If
        Catch ex As Exception
            DajMailPrimatelj = String.Empty
        End Try
    End Function
    ''' <summary>
    ''' The order is the reverse of DajMailPrimatelj: AccountingContact first, with ?. so that a
    ''' missing contact falls through to Party/Contact instead of throwing.
    ''' </summary>
    Private Function DajMailPosiljatelj(xmlNode As Xml.XmlNode) As String
        DajMailPosiljatelj = String.Empty
        Try
            If Not xmlNode("OutgoingInvoice")("InvoiceEnvelope")("Invoice")("cac:AccountingSupplierParty")("cac:AccountingContact")?("cbc:ElectronicMail") Is Nothing Then
                DajMailPosiljatelj = xmlNode("OutgoingInvoice")("InvoiceEnvelope")("Invoice")("cac:AccountingSupplierParty")("cac:AccountingContact")("cbc:ElectronicMail").InnerText
            ElseIf Not xmlNode("OutgoingInvoice")("InvoiceEnvelope")("Invoice")("cac:AccountingSupplierParty")("cac:Party")("cac:Contact")("cbc:ElectronicMail") Is Nothing Then
                DajMailPosiljatelj = xmlNode("OutgoingInvoice")("InvoiceEnvelope")("Invoice")("cac:AccountingSupplierParty")("cac:Party")("cac:Contact")("cbc:ElectronicMail").InnerText
            Else
                DajMailPosiljatelj = String.Empty
            End If
        Catch ex As Exception
            DajMailPosiljatelj = String.Empty
        End Try
    End Function
    ''' <summary>
    ''' Contact name from Party/Contact first, then from AccountingContact; a new partner receives
    ''' it as its contact.
    ''' </summary>
    Private Function DajKontaktPosiljatelj(xmlNode As Xml.XmlNode) As String
        DajKontaktPosiljatelj = String.Empty
        Try
            If Not xmlNode("OutgoingInvoice")("InvoiceEnvelope")("Invoice")("cac:AccountingSupplierParty") Is Nothing Then
                If Not xmlNode("OutgoingInvoice")("InvoiceEnvelope")("Invoice")("cac:AccountingSupplierParty")("cac:Party")("cac:Contact")("cbc:Name") Is Nothing Then
                    DajKontaktPosiljatelj = xmlNode("OutgoingInvoice")("InvoiceEnvelope")("Invoice")("cac:AccountingSupplierParty")("cac:Party")("cac:Contact")("cbc:Name").InnerText
                ElseIf Not xmlNode("OutgoingInvoice")("InvoiceEnvelope")("Invoice")("cac:AccountingSupplierParty")("cac:AccountingContact")("cbc:Name") Is Nothing Then
                    DajKontaktPosiljatelj = xmlNode("OutgoingInvoice")("InvoiceEnvelope")("Invoice")("cac:AccountingSupplierParty")("cac:AccountingContact")("cbc:Name").InnerText
                Else
                    DajKontaktPosiljatelj = String.Empty
                End If
            Else
                DajKontaktPosiljatelj = String.Empty
            End If
        Catch ex As Exception
            DajKontaktPosiljatelj = String.Empty
        End Try
    End Function
    ''' <summary>
    ''' Invoice number from the invoice's cbc:ID, then SupplierInvoiceID, then the attachment's
    ''' cbc:ID. When InvoiceEnvelope is missing the first lookup throws, so the catch returns an
    ''' empty string without trying the later sources.
    ''' </summary>
    Private Function DajBrojRacuna(xmlNode As Xml.XmlNode, xmlNodeAtt1 As Xml.XmlNode) As String
        DajBrojRacuna = String.Empty
        Try
            If Not xmlNode("OutgoingInvoice")("InvoiceEnvelope")("Invoice")("cbc:ID") Is Nothing Then
                DajBrojRacuna = xmlNode("OutgoingInvoice")("InvoiceEnvelope")("Invoice")("cbc:ID").InnerText
            ElseIf Not xmlNode("OutgoingInvoice")("SupplierInvoiceID") Is Nothing Then
                DajBrojRacuna = xmlNode("OutgoingInvoice")("SupplierInvoiceID").InnerText
            ElseIf Not xmlNodeAtt1("cbc:ID") Is Nothing Then
                DajBrojRacuna = xmlNodeAtt1("cbc:ID").InnerText
            Else
                DajBrojRacuna = String.Empty
            End If
        Catch ex As Exception
            DajBrojRacuna = String.Empty
        End Try
    End Function
    ''' <summary>
    ''' Issue date from the invoice, or from the attachment when one is given; the text is returned
    ''' without conversion.
    ''' </summary>
    Private Function DajDatumRacuna(xmlNode As Xml.XmlNode, xmlNodeAtt1 As Xml.XmlNode) As String
        DajDatumRacuna = String.Empty
        Try
            If Not xmlNode("OutgoingInvoice")("InvoiceEnvelope")("Invoice")("cbc:IssueDate") Is Nothing Then
                DajDatumRacuna = xmlNode("OutgoingInvoice")("InvoiceEnvelope")("Invoice")("cbc:IssueDate").InnerText
            ElseIf xmlNodeAtt1 IsNot Nothing Then
                If Not xmlNodeAtt1("cbc:IssueDate") Is Nothing Then
                    DajDatumRacuna = xmlNodeAtt1("cbc:IssueDate").InnerText
                Else
                    DajDatumRacuna = String.Empty
                End If
            End If

        Catch ex As Exception
            DajDatumRacuna = String.Empty
        End Try
    End Function
    ''' <summary>
    ''' Same sources and order as DajDatumRacuna, applied to the issue time.
    ''' </summary>
    Private Function DajVrijemeRacuna(xmlNode As Xml.XmlNode, xmlNodeAtt1 As Xml.XmlNode) As String
        DajVrijemeRacuna = String.Empty
        Try
            If Not xmlNode("OutgoingInvoice")("InvoiceEnvelope")("Invoice")("cbc:IssueTime") Is Nothing Then
                DajVrijemeRacuna = xmlNode("OutgoingInvoice")("InvoiceEnvelope")("Invoice")("cbc:IssueTime").InnerText
            ElseIf xmlNodeAtt1 IsNot Nothing Then
                If Not xmlNodeAtt1("cbc:IssueTime") Is Nothing Then
                    DajVrijemeRacuna = xmlNodeAtt1("cbc:IssueTime").InnerText
                Else
                    DajVrijemeRacuna = String.Empty
                End If
            End If

        Catch ex As Exception
            DajVrijemeRacuna = String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Reads the filename attribute of the first child of cac:Attachment; a Nothing node or a
    ''' missing element returns an empty string, which callers treat as no file.
    ''' </summary>
    Private Function DajFileName(xmlNodeAtt1 As Xml.XmlNode) As String
        DajFileName = String.Empty
        Try
            If Not xmlNodeAtt1("cac:Attachment").FirstChild.Attributes.GetNamedItem("filename") Is Nothing Then
                DajFileName = xmlNodeAtt1("cac:Attachment").FirstChild.Attributes.GetNamedItem("filename").InnerText
            Else
                DajFileName = String.Empty
            End If
        Catch ex As Exception
            DajFileName = String.Empty
        End Try
    End Function
    ''' <summary>
    ''' Ensures the working directory exists and deletes the four result files a run can produce, so
    ''' the checks after a run see only fresh output. Appending "" turns Nothing into an empty
    ''' string, which CreateDirectory rejects; that and any delete failure are shown in a message
    ''' box and give False.
    ''' </summary>
    Public Function OcistiEDirektorij() As Boolean

        Try

            If Not Directory.Exists(kOpcijeLokalno.RadniDirektorij & "") Then
                Directory.CreateDirectory(kOpcijeLokalno.RadniDirektorij & "")
            End If

            If File.Exists(kOpcijeLokalno.RadniDirektorij & "\data.xml") Then
                File.Delete(kOpcijeLokalno.RadniDirektorij & "\data.xml")
            End If

            If File.Exists(kOpcijeLokalno.RadniDirektorij & "\invoice.xml") Then
                File.Delete(kOpcijeLokalno.RadniDirektorij & "\invoice.xml")
            End If
            If File.Exists(kOpcijeLokalno.RadniDirektorij & "\invoicearray.xml") Then
                File.Delete(kOpcijeLokalno.RadniDirektorij & "\invoicearray.xml")
            End If
            If File.Exists(kOpcijeLokalno.RadniDirektorij & "\response.xml") Then
                File.Delete(kOpcijeLokalno.RadniDirektorij & "\response.xml")
            End If
            OcistiEDirektorij = True
        Catch ex As Exception
            MsgBox("Došlo je do greške kod čišćenja direktorija u kojem se sprema odgovor sa poslužitelja !" & vbNewLine & "Opis greške :           " & ex.Message, MsgBoxStyle.Critical, "Greška")
            OcistiEDirektorij = False
        End Try
    End Function

    ''' <summary>
    ''' Writes the row's status to each database row with the same ElectronicID and returns True
    ''' when at least one row changed. The status is an integer in the list, so its text is a plain
    ''' number in the SQL. Errors are shown and give False.
    ''' </summary>
    Private Function AzurirajStatusBaza(redak As DataRow) As Boolean
        Using cnn As New SQLiteConnection(_ConnString)
            Try
                cnn.Open()
                Dim sQuery As String = "UPDATE ZendaLor SET StatusDokumenta = " & redak("StatusDokumenta").ToString & " WHERE ElectronicID = @ElectronicID"

                Dim command As New SQLiteCommand(sQuery, cnn)
                command.Parameters.AddWithValue("@ElectronicID", redak("ElectronicID").ToString)
                If command.ExecuteNonQuery > 0 Then
                    Return True
                Else
                    Return False
                End If

            Catch ex As Exception
                MsgBox(ex.Message)
                Return False
            Finally
                cnn.Close()
            End Try
        End Using
    End Function
    ''' <summary>
    ''' Replaces the database row for this ElectronicID inside one transaction: existing rows are
    ''' deleted, the new values inserted and the new row ID read back. The ID is stored in
    ''' redak("ID") and the transaction committed only when an ID came back; otherwise everything is
    ''' rolled back, so a failed insert leaves the old row in place.
    ''' </summary>
    Private Function DodajRedakRacun(redak As DataRow) As Boolean
        Using cnn As New SQLiteConnection(_ConnString)
            Dim trans As SQLiteTransaction = Nothing
            Try
                cnn.Open()
                Dim sQuery As String = "SELECT COUNT(*) FROM ZendaLor WHERE ElectronicID = @ElectronicID"

                Dim command As New SQLiteCommand(sQuery, cnn)
                command.Parameters.AddWithValue("@ElectronicID", redak("ElectronicID").ToString)
                ' The transaction begins after the command exists, so the command is attached to
                ' it explicitly before its first use.
                trans = cnn.BeginTransaction
                command.Transaction = trans
                Dim vExist As Object
                vExist = command.ExecuteScalar
                If vExist IsNot Nothing AndAlso Not vExist.Equals(DBNull.Value) Then
                    If CInt(vExist) > 0 Then
                        sQuery = "DELETE FROM ZendaLor WHERE ElectronicID = @ElectronicID"
                        command.CommandText = sQuery

                        command.ExecuteNonQuery()
                    End If


                End If

                ' The INSERT and SELECT last_insert_rowid() run in one command, so ExecuteScalar
                ' returns the ID of the row just inserted on this connection.
                sQuery = "INSERT INTO ZendaLor (IDDokument, VrstaDokumenta, NazivSender, OIBSender, MailSender, NazivPrimatelj, OIBPrimatelj, MailPrimatelj, BrojDokumenta, DatumDokumenta, FileName, ElectronicID, StatusDokumenta, DatumObrade, Privitci, Iznos, Valuta) VALUES (@IDDokument, @VrstaDokumenta, @NazivSender, @OIBSender, @MailSender, @NazivPrimatelj, @OIBPrimatelj, @MailPrimatelj, @BrojDokumenta, @DatumDokumenta, @FileName, @ElectronicID, @StatusDokumenta, @DatumObrade, @Privitci, @Iznos, @Valuta);SELECT last_insert_rowid()"

                command.Parameters.Clear()
                With command.Parameters
                    .AddWithValue("@IDDokument", redak("IDDokument"))
                    .AddWithValue("@VrstaDokumenta", redak("VrstaDokumenta"))
                    .AddWithValue("@NazivSender", redak("NAZIV_SENDER"))
                    .AddWithValue("@OIBSender", redak("OIB_SENDER"))
                    .AddWithValue("@MailSender", redak("MAIL_SENDER"))
                    .AddWithValue("@NazivPrimatelj", redak("NAZIV_PRIMATELJ"))
                    .AddWithValue("@OIBPrimatelj", redak("OIB_PRIMATELJ"))
                    .AddWithValue("@MailPrimatelj", redak("MAIL_PRIMATELJ"))
                    .AddWithValue("@BrojDokumenta", redak("BROJ_RACUNA"))
                    ' DatumDokumenta in the database is derived from the date and time text, not
                    ' copied from the row, whose own DatumDokumenta is filled only after this
                    ' call.
                    .AddWithValue("@DatumDokumenta", DajDatumDokumenta(redak("DATUM_RACUNA").ToString, redak("VRIJEME_RACUNA").ToString))
                    .AddWithValue("@FileName", redak("FILE_NAME"))
                    .AddWithValue("@ElectronicID", redak("ElectronicID"))
                    .AddWithValue("@StatusDokumenta", redak("StatusDokumenta"))
                    .AddWithValue("@DatumObrade", redak("DatumObrade"))
                    .AddWithValue("@Privitci", redak("Privitci"))
                    .AddWithValue("@Iznos", redak("Iznos"))
                    .AddWithValue("@Valuta", redak("Valuta"))
                End With
                command.CommandText = sQuery
                vExist = command.ExecuteScalar

                If vExist IsNot Nothing AndAlso Not vExist.Equals(DBNull.Value) Then
                    ' The in-memory row receives the database ID, which Popuni later uses to
                    ' refresh this row alone.
                    redak("ID") = vExist
                    DodajRedakRacun = True
                    trans.Commit()
                Else
                    DodajRedakRacun = False
                    trans.Rollback()
                End If

            Catch ex As Exception
                If trans IsNot Nothing Then
                    trans.Rollback()
                End If
                MsgBox(ex.Message)
                Return False
            Finally
                cnn.Close()
            End Try
        End Using
    End Function
    ''' <summary>
    ''' Removes every list row with this ElectronicID and then appends redak, so the list keeps one
    ''' row for the ID; the result is always True.
    ''' </summary>
    Private Function DodajRedakRacunTablica(redak As DataRow) As Boolean
        Dim vRowaPostojeci() As DataRow
        vRowaPostojeci = _TablicaDokumenti.Select("ElectronicID = " & redak("ElectronicID").ToString)
        If vRowaPostojeci.Length > 0 Then
            For Ind = vRowaPostojeci.Length - 1 To 0 Step -1
                _TablicaDokumenti.Rows.Remove(vRowaPostojeci(Ind))
            Next
        End If

        _TablicaDokumenti.Rows.Add(redak)
        Return True
    End Function
    ''' <summary>
    ''' Loads the newest DatumObrade among received documents, meaning kinds below -1, into
    ''' DatumZadnjePreuzimanje, or Nothing when there are none, and moves the end of the download
    ''' window to now. Fields are written directly, so no PropertyChanged is raised. A database
    ''' error is shown and leaves both values unchanged; the result is 1 in every case.
    ''' </summary>
    Public Function DajDatumZadnjegPreuzimanja() As Byte
        Using cnn As New SQLiteConnection(_ConnString)
            Try
                cnn.Open()
                Dim sQuery As String = "SELECT MAX(DatumObrade)  FROM ZendaLor WHERE VrstaDokumenta < -1"
                Dim command As New SQLiteCommand(sQuery, cnn)
                ' CloseConnection closes the connection together with the reader behind
                ' ExecuteScalar; the later Close in Finally then has no effect.
                Dim vPodatak As Object = command.ExecuteScalar(CommandBehavior.CloseConnection)
                If vPodatak IsNot Nothing AndAlso Not vPodatak.Equals(DBNull.Value) Then
                    _DatumZadnjePreuzimanje = CDate(vPodatak)
                Else
                    _DatumZadnjePreuzimanje = Nothing
                End If
                _PreuzimanjeDo = Now
            Catch ex As Exception
                MsgBox("Došlo je do greške kod popunjavanja baze !" & vbNewLine & "Opis greške : " & ex.Message)
            Finally
                cnn.Close()
                _Popunjavam = False
            End Try
        End Using

        Return 1
    End Function
    ''' <summary>
    ''' Refreshes one list row by its ElectronicID: the view supplies the row's ID and Popuni(ID)
    ''' updates it in place. Database errors are swallowed and leave the list unchanged, and a
    ''' document that is not in the current list is not added.
    ''' </summary>
    Public Sub Popuni(electronicID As String)
        Dim vID As Integer = -1
        Using cnn As New SQLiteConnection(_ConnString)
            Try
                cnn.Open()
                Dim command As New SQLiteCommand("SELECT ID FROM [ZendaLorView] WHERE ElectronicID =@ElectronicID LIMIT 1", cnn)
                command.Parameters.AddWithValue("@ElectronicID", electronicID)
                Dim vPodatak As Object = command.ExecuteScalar
                If vPodatak IsNot Nothing AndAlso vPodatak.ToString.Length > 0 Then
                    vID = CInt(vPodatak)
                End If


            Catch ex As Exception
            Finally
                cnn.Close()
            End Try
        End Using

        If vID > -1 Then
            Popuni(vID)
        End If

    End Sub
    ''' <summary>
    ''' Reloads the whole list when _id_racun is -1, otherwise refreshes only the row with that ID
    ''' in place. Field values are copied by position, so the column order of ZendaLorView must match
    ''' the column order built in InicijalizirajTablice.
    ''' </summary>
    Public Sub Popuni(Optional _id_racun As Integer = -1)

        Using cnn As New SQLiteConnection(_ConnString)
            Try
                _Popunjavam = True
                ' A full reload empties the list first; a single-row refresh keeps all other rows.
                If _id_racun = -1 Then _TablicaDokumenti.Rows.Clear()

                cnn.Open()

                Dim sSqlString As String = "SELECT * FROM [ZendaLorView] "

                If _id_racun = -1 Then
                    ' The date bounds are parameters; the text filters are written inline with
                    ' single quotes doubled and percent signs removed, so each one matches as a
                    ' plain substring.
                    sSqlString &= "WHERE DatumObrade BETWEEN @DatumOd AND @DatumDo "

                    If _FilterPrimatelj.Length > 0 Then
                        sSqlString &= " AND KolonaNaziv LIKE '%" & _FilterPrimatelj.Replace("'", "''").Replace("%", "") & "%'"
                    End If
                    If _FilterOIB.Length > 0 Then
                        sSqlString &= " AND KolonaOIB LIKE '%" & _FilterOIB.Replace("'", "''").Replace("%", "") & "%'"
                    End If
                    If _FilterMail.Length > 0 Then
                        sSqlString &= " AND KolonaMail LIKE '%" & _FilterMail.Replace("'", "''").Replace("%", "") & "%'"
                    End If
                    If _FilterElectronicID.Length > 0 Then
                        sSqlString &= " AND ElectronicID LIKE '%" & _FilterElectronicID.Replace("'", "''").Replace("%", "") & "%'"
                    End If
                    ' The status filter is an integer, so its text is a plain number.
                    If _FilterStatusDokumenta > -1 Then
                        sSqlString &= " AND StatusDokumenta =" & _FilterStatusDokumenta.ToString
                    End If
                    If _VrstaPregled > -1 Then
                        If _VrstaPregled = 0 Then
                            ' 0 keeps sent kinds, 0 and above; any other value keeps received
                            ' kinds, below 0.
                            sSqlString &= " AND VrstaDokumenta >-1 "
                        Else
                            sSqlString &= " AND VrstaDokumenta <0 "
                        End If
                    End If

                Else
                    sSqlString &= "WHERE ID = " & _id_racun.ToString
                End If

                Dim command As New SQLiteCommand(sSqlString, cnn)
                If _id_racun = -1 Then
                    ' Example: a DatumOd at 14:30 becomes 00:00:00 on that day and DatumDo becomes
                    ' 23:59:59 on its day, so both end days are included in full.
                    command.Parameters.AddWithValue("@DatumOd", New DateTime(_DatumOd.Year, _DatumOd.Month, _DatumOd.Day, 0, 0, 0))
                    command.Parameters.AddWithValue("@DatumDo", New DateTime(_DatumDo.Year, _DatumDo.Month, _DatumDo.Day, 23, 59, 59))
                End If
                ' CloseConnection closes the connection when the reader is closed below.
                Dim reader As SQLiteDataReader = command.ExecuteReader(CommandBehavior.CloseConnection)
                Dim redakDokumenti As DataRow = Nothing
                While reader.Read
                    If _id_racun = -1 Then
                        redakDokumenti = TablicaDokumenti.NewRow
                    Else
                        ' In single-row mode the row must already be in the list; otherwise
                        ' redakDokumenti stays Nothing and the row read from the view is dropped.
                        If TablicaDokumenti.Select("ID = " & _id_racun.ToString).Length = 1 Then
                            redakDokumenti = TablicaDokumenti.Select("ID = " & _id_racun.ToString)(0)
                            redakDokumenti.BeginEdit()
                        End If
                    End If
                    If redakDokumenti IsNot Nothing Then
                        For Ind As Integer = 0 To reader.FieldCount - 1
                            ' A view with more fields than the list table has columns makes this
                            ' copy throw, and the catch reports the error in a message box.
                            redakDokumenti(Ind) = reader(Ind)
                        Next
                    End If
                    If _id_racun = -1 Then
                        TablicaDokumenti.Rows.Add(redakDokumenti)
                    ElseIf redakDokumenti IsNot Nothing Then
                        ' EndEdit commits the in-place change, so a bound view sees one update for
                        ' the row.
                        redakDokumenti.EndEdit()
                    End If
                End While
                reader.Close()

            Catch ex As Exception
                MsgBox("Došlo je do greške kod popunjavanja baze !" & vbNewLine & "Opis greške : " & ex.Message)
            Finally
                cnn.Close()
                ' Cleared in Finally so that a failed load does not leave the flag set.
                _Popunjavam = False
            End Try

        End Using

    End Sub
    ''' <summary>
    ''' Copies optional data from ZendaLorDodatno into columns with the same name. Field 0
    ''' (IDDokument) is the key and is skipped. With no matching row, redak is left unchanged.
    ''' </summary>
    Public Sub PopuniDodatno(redak As DataRow)
        'IDDokument, RefNarudzbenica, RefOtpremnica, RefPonuda, RefUgovor, RefPrimka, RefProjekt, RefKupac, RefDatum, SifraFina, DeliveryID, DeliveryCity, DeliveryAdress
        Using cnn As New SQLiteConnection(_ConnString)
            Try
                cnn.Open()


                Dim command As New SQLiteCommand("SELECT IDDokument, RefNarudzbenica, RefOtpremnica, RefPonuda, RefUgovor, RefPrimka, RefProjekt, RefKupac, RefDatum, SifraFina, DeliveryID, DeliveryCity, DeliveryAdress FROM ZendaLorDodatno WHERE IDDokument = @IDDokument AND VrstaDokument=@VrstaDokument", cnn)

                ' IDDokument must convert to Integer; a DBNull value throws and the catch reports
                ' it.
                command.Parameters.AddWithValue("@IDDokument", CInt(redak("IDDokument")))
                command.Parameters.AddWithValue("@VrstaDokument", redak("VrstaDokumenta"))


                Dim reader As SQLiteDataReader = command.ExecuteReader(CommandBehavior.Default)
                If reader.Read Then
                    For Ind As Integer = 1 To reader.FieldCount - 1
                        ' Only fields with a same-named column in the row's table are copied,
                        ' DBNull values included; an error partway leaves the fields copied so
                        ' far.
                        If redak.Table.Columns.Contains(reader.GetName(Ind)) Then
                            redak(reader.GetName(Ind)) = reader(Ind)
                        End If
                    Next
                End If
                reader.Close()
            Catch ex As Exception
                MsgBox("Došlo je do greške kod popunjavanja podataka !" & vbNewLine & "Opis greške : " & ex.Message)
            Finally
                cnn.Close()
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Checks the database view, not the in-memory list, so a document hidden by the filters still
    ''' counts as present. Any database error is swallowed and the result is False.
    ''' </summary>
    Public Function ImaElectronicId(_ElectronicID As String) As Boolean
        Using cnn As New SQLiteConnection(_ConnString)
            Try
                cnn.Open()
                Dim command As New SQLiteCommand("SELECT ID FROM [ZendaLorView] WHERE ElectronicID =@ElectronicID LIMIT 1", cnn)
                command.Parameters.AddWithValue("@ElectronicID", _ElectronicID)
                Dim vPodatak As Object = command.ExecuteScalar
                If vPodatak IsNot Nothing AndAlso vPodatak.ToString.Length > 0 Then
                    Return True
                End If


            Catch ex As Exception
            Finally
                cnn.Close()
            End Try
        End Using

        Return False

    End Function
    ''' <summary>
    ''' A partner qualifies when it has an OIB, address, place and post code, plus at least one of
    ''' Mail or EracunMail. With no row the result is True, as in ProvijeraZendaLorMozeStatus.
    ''' </summary>
    Public Function ProvijeraZendaLorPartner(redak As DataRow) As Boolean
        ProvijeraZendaLorPartner = True
        If Not redak Is Nothing Then
            ' DBNull.ToString is empty, so a null column fails this check the same way as an empty
            ' one.
            If redak("OIB").ToString.Length = 0 OrElse redak("Adresa").ToString.Length = 0 OrElse redak("Mjesto").ToString.Length = 0 OrElse redak("Posta").ToString.Length = 0 Then
                ProvijeraZendaLorPartner = False
            Else
                ProvijeraZendaLorPartner = True
            End If
        End If

        If ProvijeraZendaLorPartner AndAlso Not redak Is Nothing Then
            If redak("Mail").ToString.Length = 0 AndAlso redak("EracunMail").ToString.Length = 0 Then
                ProvijeraZendaLorPartner = False
            End If
        End If
    End Function

    ''' <summary>
    ''' True for Nothing or for a row whose ElectronicID is empty; False once the row has any
    ''' ElectronicID.
    ''' </summary>
    Public Function ProvijeraZendaLorMozeStatus(redak As DataRow) As Boolean
        ProvijeraZendaLorMozeStatus = True
        If Not redak Is Nothing Then
            If redak("ElectronicID").ToString.Length > 0 Then
                ProvijeraZendaLorMozeStatus = False
            Else
                ProvijeraZendaLorMozeStatus = True
            End If
        End If
    End Function
    ''' <summary>
    ''' Sets unitCode from the unit whose Naziv equals NazivMjera: its XMLOznaka when exactly one
    ''' unit matches and that code is not empty, otherwise H87. Returns True on every path.
    ''' </summary>
    Public Function EDokumentPopuniMjeru(RedakArtikal As DataRow, NazivMjera As String) As Boolean
        EDokumentPopuniMjeru = True

        Dim RedoviMjera() As DataRow = kGlavna.TablaMjere.Select("Naziv = '" & NazivMjera & "'")
        If RedoviMjera.Length = 1 Then
            If RedoviMjera(0)("XMLOznaka").ToString.Length > 0 Then
                RedakArtikal("unitCode") = RedoviMjera(0)("XMLOznaka")
                EDokumentPopuniMjeru = True
            Else
                RedakArtikal("unitCode") = "H87"
            End If
        Else
            RedakArtikal("unitCode") = "H87"
        End If

    End Function

    ''' <summary>
    ''' Copies the category code and total rate of tax row IDPorez into Redak, then the category,
    ''' scheme and tax-type names from TablicaTaxType. The result is False when the tax row is not
    ''' unique, has no XMLOznaka, is of category O or E without an XMLReason, or has a category
    ''' missing from TablicaTaxType; CategoryID and POREZ_STOPA may already be written by then.
    ''' Example: category S gives PDV, VAT and StandardRated.
    ''' </summary>
    Public Function EAvansDokumentPopuniPorez(Redak As DataRow, IDPorez As Integer, popuniti As Boolean) As Boolean
        EAvansDokumentPopuniPorez = True
        Dim RedoviPorez() As DataRow = kGlavna.TablaPorezi.Select("ID = " & IDPorez.ToString)
        If RedoviPorez.Length = 1 Then
            If RedoviPorez(0)("XMLOznaka").ToString.Length > 0 Then
                Redak("CategoryID") = RedoviPorez(0)("XMLOznaka")
                Redak("POREZ_STOPA") = RedoviPorez(0)("StopaUkupno")
                ' Only categories O and E need a reason text; other categories pass without one.
                If Redak("CategoryID").ToString = "O" Or Redak("CategoryID").ToString = "E" Then
                    If RedoviPorez(0)("XMLReason").ToString.Length > 0 Then
                        Redak("XMLReason") = RedoviPorez(0)("XMLReason")
                        EAvansDokumentPopuniPorez = True
                    Else
                        EAvansDokumentPopuniPorez = False
                    End If
                Else
                    EAvansDokumentPopuniPorez = True
                End If

            Else
                EAvansDokumentPopuniPorez = False
            End If
        Else
            EAvansDokumentPopuniPorez = False
        End If

        If EAvansDokumentPopuniPorez Then

            RedoviPorez = _TablicaTaxType.Select("CategoryID = '" & Redak("CategoryID").ToString & "'")
            If RedoviPorez.Length > 0 Then
                '        <CategoryName>PDV</CategoryName>
                '        <SchemeName>VAT</SchemeName>
                '        <SchemeTaxTypeCode>StandardRated</SchemeTaxTypeCode>
                Redak("CategoryName") = RedoviPorez(0)("CategoryName")
                Redak("SchemeName") = RedoviPorez(0)("SchemeName")
                Redak("SchemeTaxTypeCode") = RedoviPorez(0)("SchemeTaxTypeCode")

            Else
                EAvansDokumentPopuniPorez = False
            End If
        End If

    End Function

    ''' <summary>
    ''' Same steps and results as EAvansDokumentPopuniPorez. Example: category B yields PPO, VAT and
    ''' ZeroRated, and category E with an empty XMLReason gives False after CategoryID and
    ''' POREZ_STOPA are set.
    ''' </summary>
    Public Function EDokumentPopuniPorez(Redak As DataRow, IDPorez As Integer) As Boolean
        EDokumentPopuniPorez = True
        Dim RedoviPorez() As DataRow = kGlavna.TablaPorezi.Select("ID = " & IDPorez.ToString)
        If RedoviPorez.Length = 1 Then
            If RedoviPorez(0)("XMLOznaka").ToString.Length > 0 Then
                Redak("CategoryID") = RedoviPorez(0)("XMLOznaka")
                Redak("POREZ_STOPA") = RedoviPorez(0)("StopaUkupno")
                If Redak("CategoryID").ToString = "O" Or Redak("CategoryID").ToString = "E" Then
                    If RedoviPorez(0)("XMLReason").ToString.Length > 0 Then
                        Redak("XMLReason") = RedoviPorez(0)("XMLReason")
                        EDokumentPopuniPorez = True
                    Else
                        EDokumentPopuniPorez = False
                    End If
                Else
                    EDokumentPopuniPorez = True
                End If

            Else
                EDokumentPopuniPorez = False
            End If
        Else
            EDokumentPopuniPorez = False
        End If

        If EDokumentPopuniPorez Then

            RedoviPorez = _TablicaTaxType.Select("CategoryID = '" & Redak("CategoryID").ToString & "'")
            If RedoviPorez.Length > 0 Then
                '        <CategoryName>PDV</CategoryName>
                '        <SchemeName>VAT</SchemeName>
                '        <SchemeTaxTypeCode>StandardRated</SchemeTaxTypeCode>
                Redak("CategoryName") = RedoviPorez(0)("CategoryName")
                Redak("SchemeName") = RedoviPorez(0)("SchemeName")
                Redak("SchemeTaxTypeCode") = RedoviPorez(0)("SchemeTaxTypeCode")

            Else
                EDokumentPopuniPorez = False
            End If
        End If

    End Function

    ''' <summary>
    ''' Copies the GTIN from the article column named in the company options when the printing row's
    ''' artikal value is "0" or "1", and sets an empty GTIN for any other value. A missing column or
    ''' option makes the lookup throw, which also gives an empty GTIN.
    ''' </summary>
    Public Function EDokumentPopuniGTIN(RedakArtikalZaXML As DataRow, RedakArtikalZaPrintanje As DataRow) As Byte
        Try
            Select Case RedakArtikalZaPrintanje("artikal").ToString
                Case "0"
                    RedakArtikalZaXML("GTIN") = RedakArtikalZaPrintanje(kOpcijeTvrtka.zendaLorEANArtikliKolona).ToString
                Case "1"
                    RedakArtikalZaXML("GTIN") = RedakArtikalZaPrintanje(kOpcijeTvrtka.zendaLorEANArtikliKolona).ToString
                Case Else
                    RedakArtikalZaXML("GTIN") = String.Empty
            End Select

        Catch ex As Exception
            RedakArtikalZaXML("GTIN") = String.Empty
        End Try
    End Function


    Public Function DajVrstaDokumentString(ByVal m_vrsta As Integer) As String
        Return VrstaDokumentString(m_vrsta)
    End Function

    ''' <summary>
    ''' Bazni algoritam
    ''' </summary>
    ''' <param name="info"></param>
    ''' <remarks></remarks>
    Public Sub NotifyPropertyChanged(ByVal info As String)
        ' Raised synchronously on the calling thread; with no subscribers, RaiseEvent does
        ' nothing.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
End Class
