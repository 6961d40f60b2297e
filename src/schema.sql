-- The database of one company: every table, column and view that the library's SQL names.
-- Make one with: sqlite3 firma.db < schema.sql

CREATE TABLE Partneri (
    ID INTEGER PRIMARY KEY,
    Naziv TEXT,
    Adresa TEXT,
    Mjesto TEXT,
    Posta TEXT,
    Kontakt TEXT,
    OIB TEXT,
    IBAN TEXT,
    Mail TEXT,
    EracunMail TEXT,
    GDRP INTEGER DEFAULT 0,
    Aktivan INTEGER DEFAULT 1
);

CREATE TABLE Kontakti (
    ID INTEGER PRIMARY KEY,
    IDPartner INTEGER REFERENCES Partneri (ID),
    Ime TEXT,
    Mail TEXT,
    Telefon TEXT
);

CREATE TABLE Mjere (
    ID INTEGER PRIMARY KEY,
    Naziv TEXT,
    XMLOznaka TEXT
);

CREATE TABLE Porezi (
    ID INTEGER PRIMARY KEY,
    XMLOznaka TEXT,
    StopaUkupno DECIMAL(18, 2),
    XMLReason TEXT
);

CREATE TABLE Artikli (
    ID INTEGER PRIMARY KEY,
    Sifra TEXT,
    IDMjera INTEGER REFERENCES Mjere (ID),
    IDGrupa INTEGER,
    IDPorez INTEGER REFERENCES Porezi (ID),
    IDSkladiste INTEGER,
    Cijena DECIMAL(18, 2),
    MaloprodajnaCijena DECIMAL(18, 2)
);

CREATE TABLE Valute (
    ID INTEGER PRIMARY KEY,
    Sifra TEXT
);

-- Purchase invoices; Placeno is the paid flag.
CREATE TABLE UFakture (
    ID INTEGER PRIMARY KEY,
    Broj INTEGER,
    Datum DATETIME,
    Partner INTEGER REFERENCES Partneri (ID),
    IDValuta INTEGER REFERENCES Valute (ID),
    Model TEXT,
    PozivBroj TEXT,
    DobavljacBroj TEXT,
    Sveukupno DECIMAL(18, 2),
    Placeno INTEGER DEFAULT 0,
    PlacenoDatum DATETIME
);

CREATE TABLE UFakturePlacanje (
    ID INTEGER PRIMARY KEY,
    IDUFakture INTEGER REFERENCES UFakture (ID),
    Datum DATETIME,
    Iznos DECIMAL(18, 2),
    rbr INTEGER,
    entryReference TEXT,
    merPaymentId TEXT,
    Finished INTEGER DEFAULT 0
);

CREATE TABLE FakturePlacanje (
    ID INTEGER PRIMARY KEY,
    IDFakture INTEGER,
    Datum DATETIME,
    Iznos DECIMAL(18, 2),
    rbr INTEGER,
    entryReference TEXT
);

CREATE TABLE FaktureMaloPlacanje (
    ID INTEGER PRIMARY KEY,
    IDFakture INTEGER,
    Datum DATETIME,
    Iznos DECIMAL(18, 2),
    rbr INTEGER,
    entryReference TEXT
);

CREATE TABLE AvansRacunPlacanje (
    ID INTEGER PRIMARY KEY,
    IDAvansRacun INTEGER,
    Datum DATETIME,
    Iznos DECIMAL(18, 2),
    rbr INTEGER,
    entryReference TEXT
);

-- Payments sent to the open-banking service; Datum is the local time of the insert.
CREATE TABLE EPlatiPayments (
    Id INTEGER PRIMARY KEY,
    Datum DATETIME DEFAULT (datetime('now', 'localtime')),
    VrstaDokument INTEGER,
    IDDokument INTEGER,
    IDZiro INTEGER,
    merERPPaymentId TEXT,
    endToEndIdentification TEXT,
    DEBTCurrency TEXT,
    DEBTAccount TEXT,
    CREDCurrency TEXT,
    CREDAccount TEXT,
    CREDName TEXT,
    transactionStatus TEXT,
    merPaymentId TEXT,
    merChangeTime DATETIME,
    scaRedirect TEXT,
    Finished INTEGER,
    paymentAmount DECIMAL(18, 2),
    paymentCurrency TEXT
);

-- Documents exchanged through the e-invoice client. VrstaDokumenta < 0 marks received ones.
CREATE TABLE ZendaLor (
    ID INTEGER PRIMARY KEY,
    IDDokument INTEGER,
    VrstaDokumenta INTEGER,
    NazivSender TEXT,
    OIBSender TEXT,
    MailSender TEXT,
    NazivPrimatelj TEXT,
    OIBPrimatelj TEXT,
    MailPrimatelj TEXT,
    BrojDokumenta TEXT,
    DatumDokumenta DATETIME,
    FileName TEXT,
    ElectronicID TEXT,
    StatusDokumenta INTEGER,
    DatumObrade DATETIME,
    Privitci TEXT,
    Iznos DECIMAL(18, 2),
    Valuta TEXT
);

-- A document's extra e-invoice data: references, delivery, FINA code.
CREATE TABLE ZendaLorDodatno (
    ID INTEGER PRIMARY KEY,
    IDDokument INTEGER,
    VrstaDokument INTEGER,
    RefNarudzbenica TEXT,
    RefOtpremnica TEXT,
    RefPonuda TEXT,
    RefUgovor TEXT,
    RefPrimka TEXT,
    RefProjekt TEXT,
    RefKupac TEXT,
    RefDatum DATETIME,
    SifraFina TEXT,
    DeliveryID TEXT,
    DeliveryCity TEXT,
    DeliveryAdress TEXT
);

-- Columns in the order of ZendaLor.InicijalizirajTablice, which copies them by position. The
-- Kolona columns carry the other party: the sender of a received document, the receiver of a
-- sent one.
CREATE VIEW ZendaLorView AS
SELECT ID,
       IDDokument,
       VrstaDokumenta,
       StatusDokumenta,
       DatumObrade,
       NazivSender AS NAZIV_SENDER,
       OIBSender AS OIB_SENDER,
       MailSender AS MAIL_SENDER,
       NazivPrimatelj AS NAZIV_PRIMATELJ,
       OIBPrimatelj AS OIB_PRIMATELJ,
       MailPrimatelj AS MAIL_PRIMATELJ,
       BrojDokumenta AS BROJ_RACUNA,
       date(DatumDokumenta) AS DATUM_RACUNA,
       time(DatumDokumenta) AS VRIJEME_RACUNA,
       FileName AS FILE_NAME,
       ElectronicID,
       Privitci,
       DatumDokumenta,
       CASE WHEN VrstaDokumenta < 0 THEN NazivSender ELSE NazivPrimatelj END AS KolonaNaziv,
       CASE WHEN VrstaDokumenta < 0 THEN OIBSender ELSE OIBPrimatelj END AS KolonaOIB,
       CASE WHEN VrstaDokumenta < 0 THEN MailSender ELSE MailPrimatelj END AS KolonaMail,
       Iznos,
       Valuta
FROM ZendaLor;
