' Converts a calculation job into tables of Asson.dat in the destination folder: it extracts the
' .e00 archive, loads and calculates the project, then drops, recreates and fills a fixed set of
' tables. Convert drives every step and keeps state in fields, namely the Asson.dat connection,
' the loaded project, its climatized rooms and the highest room key, which the Friend import
' methods read after Convert has filled the tables. With full conversion, floors and rooms come
' from the CAD export when EcCad700.dx exists in the source folder, else from Ec700IG.mdb. The CAD
' path first gives the engine the project's thermal and shadow structures.
#Region "Imports"

Option Explicit On

Imports System
Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Data.OleDb
Imports Valvano

#End Region

''' <summary>
''' ComClass exposes the class to COM under the three GUIDs below, so the public Convert overloads
''' form its COM interface while the Friend and Private members stay outside it.
''' </summary>
<ComClass(Cnv700to601.ClassId, Cnv700to601.InterfaceId, Cnv700to601.EventsId)> _
Public Class Cnv700to601

#Region "COM GUIDs"
    ''' <summary>
    ''' Registered COM clients find the class, its interface and its event interface through these
    ''' values, so changing any of them breaks existing registrations.
    ''' </summary>
    Public Const ClassId As String = "c4dbe2e9-7b00-4339-a090-038372496340"
    Public Const InterfaceId As String = "06d2d3fc-0cc9-4621-b2ed-19983acd3acc"
    Public Const EventsId As String = "f1873a33-38d7-4076-b910-b53c461fede0"
#End Region

#Region "Constants"
    ''' <summary>
    ''' File name looked for in the source folder; its presence makes Convert take the CAD engine
    ''' import, and importEcCadEngine passes its full path to the export call.
    ''' </summary>
    Private Const DWG_ECCADENGINE As String = "EcCad700.dx"
    ''' <summary>
    ''' Passed by name to the CAD export call, together with the source folder.
    ''' </summary>
    Private Const DBCDLL_FILENAME As String = "Dbcdll32.dll"
#End Region

#Region "Local Variables"

    ''' <summary>
    ''' Shared message buffer: the database helpers write error text into it and every SQL
    ''' statement's result is stored here, so it only ever holds the last result and is overwritten
    ''' by each call in every method.
    ''' </summary>
    Private mstrMsg As String
    ''' <summary>
    ''' Created anew by each Convert call; the import methods report through it too, so they rely on
    ''' Convert having set it up first.
    ''' </summary>
    Private mobjMsg As Valvano.EcMsg
    ''' <summary>
    ''' Connection to Asson.dat, the target of every DROP, CREATE and INSERT here; opened in Convert
    ''' and closed at its end, after the chosen import has written into it.
    ''' </summary>
    Private mconAsson As OleDbConnection
    Private mconEcTable As OleDbConnection

    ''' <summary>
    ''' Source job connection, opened on the source folder and used to load mobjProgetto; closed on
    ''' both the normal path and the early-exit path.
    ''' </summary>
    Private mclsMdb As ECT1Engine.oledbProgetto
    ''' <summary>
    ''' Project loaded from the source job; Convert computes its results, and the import methods
    ''' read its settings, thermal elements, shadings and summer results.
    ''' </summary>
    Private mobjProgetto As ECT1Engine.Progetto

    ''' <summary>
    ''' Climatized rooms captured by Convert before the import step; importEcCadEngine searches this
    ''' list to match grouped CAD rooms to calculated rooms.
    ''' </summary>
    Private mlstLocaliClimatizzati As IList(Of ECT1Engine.LocaleClimatizzato)
    ''' <summary>
    ''' Highest room key written to Locali_Gen so far: Convert raises it to the largest project room
    ''' key and importEcCadEngine increments it for each grouped room, so new ID_Locale values stay
    ''' above every project key. Example: project keys 3, 7 and 5 leave 7, so two grouped rooms get
    ''' 8 and 9. It is set to 0 only when the object is created, not at the start of Convert.
    ''' </summary>
    Private mintLastRoomKey As Integer = 0

#End Region

    ''' <summary>
    ''' A public parameterless constructor lets COM clients create the class; all working state is
    ''' set up inside Convert instead.
    ''' </summary>
    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Shorthand for a full conversion that also shows the CAD warnings; it returns whatever the
    ''' five-argument overload returns.
    ''' </summary>
    Public Function Convert( _
                        ByVal vstrSourcePath As String, _
                        ByVal vstrDestPath As String, _
                        ByVal vstrPathNameE00 As String _
                        ) As Integer

        Return Convert(vstrSourcePath, vstrDestPath, vstrPathNameE00, True, True)

    End Function

    ''' <summary>
    ''' Rebuilds the destination tables from the source job and returns 0 when the steps succeed
    ''' without a full conversion, the import method's result when blnFullConversion is True, or the
    ''' early-exit result. The steps run in a fixed order: extract the archive, open Asson.dat,
    ''' initialise climate data, open and load the source job, compute winter power and energy, drop
    ''' and recreate the tables, then fill them from project data. blnReportMessage only reaches the
    ''' CAD import, where it controls the warning box.
    ''' </summary>
    Public Function Convert( _
                            ByVal vstrSourcePath As String, _
                            ByVal vstrDestPath As String, _
                            ByVal vstrPathNameE00 As String, _
                            ByVal blnFullConversion As Boolean, _
                            ByVal blnReportMessage As Boolean _
                            ) As Integer

        ' Runtime errors jump to ErrorHandler, which either skips or retries the failing
        ' statement; the early-exit label is reached only through GoTo.
        On Error GoTo ErrorHandler

        ' Per-call state is reset here, so each Convert starts with a fresh message object and
        ' new, not yet opened, connection objects.
        mstrMsg = String.Empty
        mobjMsg = New Valvano.EcMsg()
        mobjMsg.MsgTitle = My.Application.Info.Title

        ' mconAsson is opened by EcDatabase below; until then it is only an empty connection
        ' object.
        mconAsson = New OleDbConnection()
        mconEcTable = New OleDbConnection()

        With Me

            ' A new empty project is created on every call and filled by Load below; the import
            ' methods later work on this same instance.
            mobjProgetto = New ECT1Engine.Progetto()

            Dim resUnzip As Long

            'Decomprime il file *.e00 nella directory di topoemetria Ecw'
            resUnzip = Valvano.EcBase.Unzip(vstrPathNameE00, vstrSourcePath) ' Per la nuova versione 1.6.3 dei DLL
            ' A nonzero code from Unzip aborts before any database is touched, and the code is
            ' appended to the message. Unzip writes into vstrSourcePath, the folder that
            ' OpenConnection and both import methods read afterwards.
            If resUnzip <> 0 Then
                mobjMsg.Message("Errore in lettura lavoro EC700 " & _
                   "(probabilmente in uso da altro utente). Err.n° " & resUnzip, "x", "")
                GoTo ExitConvert
            End If

            ' Only the ErrOpen result aborts; any other return lets the conversion go on with
            ' mconAsson as the target of all later statements. AddSlash gives the destination
            ' folder a trailing separator before the file name is appended.
            If EcDataObj.EcDatabase(mconAsson, _
                    EcSystem.AddSlash(vstrDestPath) & "Asson.dat", "", "", mstrMsg) = Valvano.EcDataObj.eDataErr.ErrOpen Then
                ' Apre database e visualizza messaggio in caso di errore se restituito
                mobjMsg.Message("Errore in apertura lavoro v7." & vbCr & mstrMsg, "x", "")
                GoTo ExitConvert
            End If

            ' Climate data must be initialised before the project is loaded and calculated; on
            ' failure the library's last error text is shown.
            If Not ECClima.ItalyLib.Initialize() Then
                mobjMsg.Message("Errore in apertura dati climatici." & vbCr & ECClima.ItalyLib.GetLastError().Message, "x", "")
                GoTo ExitConvert
            End If

            ' The source connection object is created only here, so an exit taken before this
            ' point finds mclsMdb not yet set by this call.
            mclsMdb = New ECT1Engine.oledbProgetto()

            ' The source connection is opened on the folder the archive was just extracted to.
            If Not mclsMdb.OpenConnection(vstrSourcePath) Then
                mobjMsg.Message("Errore in apertura lavoro v8." & vbCr & mclsMdb.GetLastError().Message, "x", "")
                GoTo ExitConvert
            End If

            ' Load must succeed before the two calculations that follow, winter power first and
            ' then energy; both leave results inside mobjProgetto that are read further down,
            ' CalcPowerWin.Rooms per room and CalcEnergyWin.Results per zone.
            If Not mclsMdb.Load(mobjProgetto) Then
                mobjMsg.Message("Errore in caricamento lavoro." & vbCr & mclsMdb.GetLastError().Message, "x", "")
                GoTo ExitConvert
            End If

            'Calcolo dell'invernale
            If Not mobjProgetto.CalcPowerWin.Compute(mobjProgetto, mstrMsg) Then
                ' The winter power result is required; on failure the conversion stops here,
                ' before any table is dropped.
                mobjMsg.Message("Errore in calcolo potenze lavoro." & vbCr & mstrMsg, "x", "")
                GoTo ExitConvert
            End If

            'Calcolo dell'energia
            If Not mobjProgetto.CalcEnergyWin.Compute(mobjProgetto, mstrMsg) Then
                ' Energy is computed after winter power; its per-zone monthly results feed the
                ' Ris_Zone_CCR rows below.
                mobjMsg.Message("Errore in calcolo energia lavoro." & vbCr & mstrMsg, "x", "")
                GoTo ExitConvert
            End If

            'DROP
            mstrMsg = EcDataObj.EcSqlExec(mconAsson, "DROP TABLE Calcoli")
            ' Each drop result overwrites mstrMsg without being shown, so a table that does not
            ' exist yet does not stop the conversion; every dropped table is recreated just below
            ' with a fixed layout.
            mstrMsg = EcDataObj.EcSqlExec(mconAsson, "DROP TABLE Dati_Comune")
            mstrMsg = EcDataObj.EcSqlExec(mconAsson, "DROP TABLE Dati_Climatici ")
            mstrMsg = EcDataObj.EcSqlExec(mconAsson, "DROP TABLE StrOpache ")
            mstrMsg = EcDataObj.EcSqlExec(mconAsson, "DROP TABLE StrStrati ")
            mstrMsg = EcDataObj.EcSqlExec(mconAsson, "DROP TABLE Ris_Aria_Primaria")
            mstrMsg = EcDataObj.EcSqlExec(mconAsson, "DROP TABLE Ris_Locali_Est")
            mstrMsg = EcDataObj.EcSqlExec(mconAsson, "DROP TABLE Ris_Zone_CCR")
            mstrMsg = EcDataObj.EcSqlExec(mconAsson, "DROP TABLE Locali_Est")
            mstrMsg = EcDataObj.EcSqlExec(mconAsson, "DROP TABLE Locali_Inv")
            mstrMsg = EcDataObj.EcSqlExec(mconAsson, "DROP TABLE Locali_Gen")
            mstrMsg = EcDataObj.EcSqlExec(mconAsson, "DROP TABLE [Zone]")
            mstrMsg = EcDataObj.EcSqlExec(mconAsson, "DROP TABLE igDatiPiano")
            mstrMsg = EcDataObj.EcSqlExec(mconAsson, "DROP TABLE ecgLocali")

            'CREATE
            mstrMsg = EcDataObj.EcSqlExec(mconAsson, "CREATE TABLE Calcoli (" & _
                                                     "Coeff_corr_inv SINGLE," & _
                                                     "Coeff_corr_est SINGLE," & _
                                                     "COMMITTENTE TEXT(80)," & _
                                                     "IND_COMMITT TEXT(80)," & _
                                                     "EDIFICIO_DESCR TEXT(80)," & _
                                                     "INDIRIZZO TEXT(80)," & _
                                                     "Studio TEXT(80)," & _
                                                     "IndStudio TEXT(80)," & _
                                                     "UNI BIT," & _
                                                     "TEMP_OUT_ADOTTATA SINGLE" & _
                                                     ")")
            ' CREATE results, unlike the drops, are passed to the message object; a failed CREATE
            ' does not stop the conversion.
            mobjMsg.Message(mstrMsg)

            ' Dati_Comune receives a single row holding the project's TempEstProg value, written
            ' by one INSERT further down.
            mstrMsg = EcDataObj.EcSqlExec(mconAsson, "CREATE TABLE Dati_Comune (" & _
                                                     "TEMP_OUT_PROG SINGLE" & _
                                                     ")")
            mobjMsg.Message(mstrMsg)

            ' SET is bracketed because it is an SQL keyword, and the INSERT below brackets it the
            ' same way. Each row is one variable with one column per month.
            mstrMsg = EcDataObj.EcSqlExec(mconAsson, "CREATE TABLE Dati_Climatici (" & _
                                                     "VARIABILE TEXT(5)," & _
                                                     "GEN SINGLE," & _
                                                     "FEB SINGLE," & _
                                                     "MAR SINGLE," & _
                                                     "APR SINGLE," & _
                                                     "MAG SINGLE," & _
                                                     "GIU SINGLE," & _
                                                     "LUG SINGLE," & _
                                                     "AGO SINGLE," & _
                                                     "[SET] SINGLE," & _
                                                     "OTT SINGLE," & _
                                                     "NOV SINGLE," & _
                                                     "DIC SINGLE" & _
                                                     ")")
            mobjMsg.Message(mstrMsg)

            ' StrOpache and StrStrati are linked by Codice: each StrOpache row carries the element
            ' key, and each of its layers becomes a StrStrati row with that same Codice and its
            ' own Strato number.
            mstrMsg = EcDataObj.EcSqlExec(mconAsson, "CREATE TABLE StrOpache (Codice LONG, NumStr BYTE, Descr TEXT(255), Spessore SINGLE, TipoStr TEXT(1), Upotenza SINGLE)")
            mobjMsg.Message(mstrMsg)

            ' Every column here is filled by the layer INSERT below, which names them explicitly,
            ' so a rename has to be made in both places.
            mstrMsg = EcDataObj.EcSqlExec(mconAsson, "CREATE TABLE StrStrati (Codice LONG, Strato BYTE, CodMateriale TEXT(10), Descr TEXT(255), Spessore SINGLE, Conduttivita SINGLE, Maggiorazione INTEGER, Permeanza50 SINGLE, Permeanza95 SINGLE, CapacitaTerm SINGLE, MassaVol SINGLE, MassaSup SINGLE, Resistenza SINGLE, Trasmittanza SINGLE, SpessoreStd SINGLE, Disegno TEXT(5), PathFileIMG TEXT(255), CodPannello TEXT(10), PassoMin INTEGER, PassoMax INTEGER, PassoStep INTEGER)")
            mobjMsg.Message(mstrMsg)

            '====================================================
            '   Gestione Zone
            '====================================================
            mstrMsg = EcDataObj.EcSqlExec(mconAsson, "CREATE TABLE [Zone] (" & _
                                                        "NR_Zona SHORT," & _
                                                        "ID_Zona LONG," & _
                                                        "NR_Zone_Simili SHORT" & _
                                                        ")")
            mobjMsg.Message(mstrMsg)

            ' Locali_Gen, Locali_Inv and Locali_Est key their rows by ID_Locale, which is the
            ' project room key for project rooms and a key above mintLastRoomKey for grouped CAD
            ' rooms; ID_Zona holds the zone number used in [Zone].
            mstrMsg = EcDataObj.EcSqlExec(mconAsson, "CREATE TABLE Locali_Gen (" & _
                                                        "ID_Zona LONG," & _
                                                        "ID_Locale LONG," & _
                                                        "Progr SHORT," & _
                                                        "Descrizione TEXT(50)," & _
                                                        "Tipo_Calcolo TEXT(1)," & _
                                                        "Altezza SINGLE," & _
                                                        "Superf_Pianta_Calc SINGLE" & _
                                                        ")")
            mobjMsg.Message(mstrMsg)

            mstrMsg = EcDataObj.EcSqlExec(mconAsson, "CREATE TABLE Locali_Inv (" & _
                                                        "ID_Locale LONG," & _
                                                        "Temp_Int SINGLE," & _
                                                        "Qa SINGLE," & _
                                                        "Qt SINGLE," & _
                                                        "Qu SINGLE," & _
                                                        "Qgr SINGLE," & _
                                                        "Qv SINGLE," & _
                                                        "Qz SINGLE," & _
                                                        "Qn SINGLE" & _
                                                        ")")
            mobjMsg.Message(mstrMsg)

            mstrMsg = EcDataObj.EcSqlExec(mconAsson, "CREATE TABLE Locali_Est (ID_Locale LONG,Temp_Int_BA SINGLE,Ricambi SINGLE)")
            mobjMsg.Message(mstrMsg)

            ' Ris_Zone_CCR receives twelve rows per zone, one per month, written in the zone loop.
            mstrMsg = EcDataObj.EcSqlExec(mconAsson, "CREATE TABLE Ris_Zone_CCR (ID_ZONA LONG,MESE SHORT,GIORNO SINGLE,Qh SINGLE)")
            mobjMsg.Message(mstrMsg)

            ' Ris_Locali_Est is only filled when AbilEstPot is set, with one row per room and
            ' month from the summer calculation.
            mstrMsg = EcDataObj.EcSqlExec(mconAsson, "CREATE TABLE Ris_Locali_Est (ID_Locale LONG,Mese SHORT,Ora SHORT,Qs SINGLE,Ql SINGLE,Qg SINGLE)")
            mobjMsg.Message(mstrMsg)

            mstrMsg = EcDataObj.EcSqlExec(mconAsson, "CREATE TABLE Ris_Aria_Primaria (ID_Locale LONG,Ora SHORT,PotenzaAriaP SINGLE,PotenzaSenVentil SINGLE,PotenzaLatVentil SINGLE,PotenzaTotVentil SINGLE,[Qs/Qt] SINGLE,Massimo BIT)")
            mobjMsg.Message(mstrMsg)

            '   Dati Based_CAD
            mstrMsg = EcDataObj.EcSqlExec(mconAsson, "CREATE TABLE [igDatiPiano] (" & _
                                                       "ID_PIANO INTEGER CONSTRAINT PKID_igDatiPiano PRIMARY KEY, " & _
                                                       "PIANO INTEGER, " & _
                                                       "DESCRIZIONE NVARCHAR(50), " & _
                                                       "ALTEZZA REAL, " & _
                                                       "UniMisura REAL, " & _
                                                       "DimXSfondo REAL, " & _
                                                       "DimYSfondo REAL, " & _
                                                       "BaseXSfondo REAL, " & _
                                                       "BaseYSfondo REAL, " & _
                                                       "StepXGriglia REAL, " & _
                                                       "StepYGriglia REAL, " & _
                                                       "DwgSfondo NVARCHAR(255), " & _
                                                       "BmpSfondo NVARCHAR(255), " & _
                                                       "SnapXGriglia REAL, " & _
                                                       "SnapYGriglia REAL" & _
                                                       ")")
            mobjMsg.Message(mstrMsg)

            ' The two-part primary key (ID_PIANO, ID) makes a repeated room ID on the same floor
            ' fail its INSERT, which ends either import path.
            mstrMsg = EcDataObj.EcSqlExec(mconAsson, "CREATE TABLE [ecgLocali] (" & _
                                                        "ID_PIANO INTEGER, " & _
                                                        "ID NVARCHAR(10), " & _
                                                        "ZONA INTEGER, " & _
                                                        "LOCALE INTEGER, " & _
                                                        "DESCRIZIONE NVARCHAR(50), " & _
                                                        "CONSTRAINT PKID_ecgLocali PRIMARY KEY(ID_PIANO, ID)" & _
                                                        ")")
            mobjMsg.Message(mstrMsg)

            'Registrazioni tabella "Calcoli"
            mstrMsg = EcDataObj.EcSqlExec(mconAsson, "INSERT INTO Calcoli " & _
                    "(Coeff_corr_inv,Coeff_corr_est," & _
                    "COMMITTENTE,IND_COMMITT,EDIFICIO_DESCR,INDIRIZZO,Studio,IndStudio,UNI,TEMP_OUT_ADOTTATA" & _
                    ") " & _
                    "VALUES (" & _
                    EcDataObj.SqlFormatField(mobjProgetto.PrjSettings.CoeffSicuzInv, VariantType.Single) & "," & _
                    EcDataObj.SqlFormatField(mobjProgetto.PrjSettings.CoeffSicuzEst, VariantType.Single) & "," & _
                    EcDataObj.SqlFormatField(mobjProgetto.CommittDescr.Substring(0, Math.Min(80, mobjProgetto.CommittDescr.Length)), VariantType.String) & "," & _
                    EcDataObj.SqlFormatField(mobjProgetto.CommittIndir.Substring(0, Math.Min(80, mobjProgetto.CommittIndir.Length)), VariantType.String) & "," & _
                    EcDataObj.SqlFormatField(mobjProgetto.EdificioDescr.Substring(0, Math.Min(80, mobjProgetto.EdificioDescr.Length)), VariantType.String) & "," & _
                    EcDataObj.SqlFormatField(mobjProgetto.EdificioIndir.Substring(0, Math.Min(80, mobjProgetto.EdificioIndir.Length)), VariantType.String) & "," & _
                    EcDataObj.SqlFormatField(mobjProgetto.StudioDescr.Substring(0, Math.Min(80, mobjProgetto.StudioDescr.Length)), VariantType.String) & "," & _
                    EcDataObj.SqlFormatField(mobjProgetto.StudioIndir.Substring(0, Math.Min(80, mobjProgetto.StudioIndir.Length)), VariantType.String) & ",0," & _
                    EcDataObj.SqlFormatField(mobjProgetto.DatiClima.TempEstAdottata, VariantType.Single) & _
                    ")")
            ' The Calcoli row just built cuts each of the six text fields to 80 characters with
            ' Substring and Math.Min to fit TEXT(80): a 95-character client name keeps its first
            ' 80, a 20-character one stays whole. Each string is read through Length, so none may
            ' be Nothing. UNI is always written as 0.
            mobjMsg.Message(mstrMsg)

            'Registrazioni tabella "Dati_Comune"
            mstrMsg = EcDataObj.EcSqlExec(mconAsson, "INSERT INTO Dati_Comune " & _
                    "(TEMP_OUT_PROG" & _
                    ") " & _
                    "VALUES (" & _
                    EcDataObj.SqlFormatField(mobjProgetto.DatiClima.TempEstProg, VariantType.Single) & _
                    ")")
            ' Dati_Comune gets exactly one row per conversion, since the table was just recreated
            ' empty.
            mobjMsg.Message(mstrMsg)

            'Registrazioni tabella "Dati_Climatici"
            Dim lMeseValori As ECClima.DatiMesi = mobjProgetto.DatiClima.DatiGeo.DettagliMensili(ECClima.eTpGr.c03TempMedia)
            ' Only the c03TempMedia series is written, as a single row labelled 'Tmed', with the
            ' twelve values read from the same DatiMesi object in calendar order from Gennaio to
            ' Dicembre.
            mstrMsg = EcDataObj.EcSqlExec(mconAsson, "INSERT INTO Dati_Climatici " & _
                    "(VARIABILE,GEN,FEB,MAR,APR,MAG,GIU,LUG,AGO,[SET],OTT,NOV,DIC" & _
                    ") " & _
                    "VALUES ('Tmed'," & _
                    EcDataObj.SqlFormatField(lMeseValori.Valore(ECClima.eMesi.Gennaio), VariantType.Single) & "," & _
                    EcDataObj.SqlFormatField(lMeseValori.Valore(ECClima.eMesi.Febbraio), VariantType.Single) & "," & _
                    EcDataObj.SqlFormatField(lMeseValori.Valore(ECClima.eMesi.Marzo), VariantType.Single) & "," & _
                    EcDataObj.SqlFormatField(lMeseValori.Valore(ECClima.eMesi.Aprile), VariantType.Single) & "," & _
                    EcDataObj.SqlFormatField(lMeseValori.Valore(ECClima.eMesi.Maggio), VariantType.Single) & "," & _
                    EcDataObj.SqlFormatField(lMeseValori.Valore(ECClima.eMesi.Giugno), VariantType.Single) & "," & _
                    EcDataObj.SqlFormatField(lMeseValori.Valore(ECClima.eMesi.Luglio), VariantType.Single) & "," & _
                    EcDataObj.SqlFormatField(lMeseValori.Valore(ECClima.eMesi.Agosto), VariantType.Single) & "," & _
                    EcDataObj.SqlFormatField(lMeseValori.Valore(ECClima.eMesi.Settembre), VariantType.Single) & "," & _
                    EcDataObj.SqlFormatField(lMeseValori.Valore(ECClima.eMesi.Ottobre), VariantType.Single) & "," & _
                    EcDataObj.SqlFormatField(lMeseValori.Valore(ECClima.eMesi.Novembre), VariantType.Single) & "," & _
                    EcDataObj.SqlFormatField(lMeseValori.Valore(ECClima.eMesi.Dicembre), VariantType.Single) & _
                    ")")
            mobjMsg.Message(mstrMsg)

            ' rimuove i riferimenti a lMeseValori '
            lMeseValori = Nothing

            'Registrazioni tabella "StrOpache"
            Dim lSt As ECT1Engine.StrutturaOpaca
            ' Only opaque structures whose TipoElem is Cassonetto are written to StrOpache and
            ' StrStrati; every other element, including opaque structures of other kinds, is
            ' skipped.
            For Each lelTermico As ECT1Engine.ElementoTermico In mobjProgetto.ElementiTermici
                If TypeOf lelTermico Is ECT1Engine.StrutturaOpaca AndAlso lelTermico.TipoElem = Valvano.Stratigrafia.CalcoliStratigrafia.eTipoElem.Cassonetto Then
                    lSt = CType(lelTermico, ECT1Engine.StrutturaOpaca)
                    ' Codice is the element key, the link to its layers; Numero is formatted as
                    ' Short for the BYTE column NumStr, and TipoStr is always 'P'.
                    mstrMsg = EcDataObj.EcSqlExec(mconAsson, "INSERT INTO [StrOpache] (Codice, NumStr, Descr, Spessore, TipoStr, Upotenza) VALUES (" & _
                        EcDataObj.SqlFormatField(lSt.Key, VariantType.Long) & "," & _
                        EcDataObj.SqlFormatField(lSt.Numero, VariantType.Short) & "," & _
                        EcDataObj.SqlFormatField(lSt.Descrizione, VariantType.String) & "," & _
                        EcDataObj.SqlFormatField(lSt.Spessore, VariantType.Single) & "," & _
                        EcDataObj.SqlFormatField("P", VariantType.String) & "," & _
                        EcDataObj.SqlFormatField(lSt.Up, VariantType.Single) & _
                        ")")
                    mobjMsg.Message(mstrMsg)

                    'Registrazioni tabella "StrStrati"
                    Dim lStrato As Valvano.Stratigrafia.Strato
                    ' Each layer of the structure becomes one StrStrati row under the structure's
                    ' key, in the order Stratigrafia returns them.
                    For Each lStrato In lSt.Stratigrafia()
                        Dim lstrIMGPath As String = ""
                        ' A missing image path is stored as an empty string instead of being
                        ' passed on as Nothing.
                        If Not lStrato.Materiale.IMGPath Is Nothing Then
                            lstrIMGPath = lStrato.Materiale.IMGPath
                        End If
                        ' Materials whose TipoIntercapedine is not Nessuna have their code passed
                        ' through GetOldCodStratoFromNewOne with the Cassonetto kind: for example
                        ' e12 becomes e5 and e20 becomes e7. Other materials keep their code as it
                        ' is.
                        Dim lstrCodMat As String = lStrato.Materiale.Codice
                        If lStrato.Materiale.TipoIntercapedine <> Valvano.Stratigrafia.CalcoliStratigrafia.eTipoInterc.Nessuna Then
                            lstrCodMat = GetOldCodStratoFromNewOne(lstrCodMat, Valvano.Stratigrafia.CalcoliStratigrafia.eTipoElem.Cassonetto)
                        End If

                        ' Spessore comes from the layer while SpessoreStd comes from the material,
                        ' so both thicknesses are kept side by side.
                        mstrMsg = EcDataObj.EcSqlExec(mconAsson, "INSERT INTO [StrStrati] (Codice, Strato, Spessore, CodMateriale, Descr, Conduttivita, Maggiorazione, Permeanza50, Permeanza95, CapacitaTerm, MassaVol, MassaSup, Resistenza, Trasmittanza, SpessoreStd, Disegno, PathFileIMG, CodPannello, PassoMin, PassoMax, PassoStep) VALUES (" & _
                        EcDataObj.SqlFormatField(lelTermico.Key, VariantType.Long) & "," & _
                        EcDataObj.SqlFormatField(lStrato.NumStrato, VariantType.Short) & "," & _
                        EcDataObj.SqlFormatField(lStrato.Spessore, VariantType.Single) & "," & _
                        EcDataObj.SqlFormatField(lstrCodMat, VariantType.String) & "," & _
                        EcDataObj.SqlFormatField(lStrato.Materiale.Descrizione, VariantType.String) & "," & _
                        EcDataObj.SqlFormatField(lStrato.Materiale.Conduttivita, VariantType.Single) & "," & _
                        EcDataObj.SqlFormatField(lStrato.Materiale.PercMaggCond, VariantType.Integer) & "," & _
                        EcDataObj.SqlFormatField(lStrato.Materiale.Perm50, VariantType.Single) & "," & _
                        EcDataObj.SqlFormatField(lStrato.Materiale.Perm95, VariantType.Single) & "," & _
                        EcDataObj.SqlFormatField(lStrato.Materiale.CapacitaTermica, VariantType.Single) & "," & _
                        EcDataObj.SqlFormatField(lStrato.Materiale.MassaVol, VariantType.Single) & "," & _
                        EcDataObj.SqlFormatField(lStrato.Materiale.MassaSuperficiale, VariantType.Single) & "," & _
                        EcDataObj.SqlFormatField(lStrato.Materiale.Resistenza, VariantType.Single) & "," & _
                        EcDataObj.SqlFormatField(lStrato.Materiale.Trasmittanza, VariantType.Single) & "," & _
                        EcDataObj.SqlFormatField(lStrato.Materiale.Spessore, VariantType.Single) & "," & _
                        EcDataObj.SqlFormatField(lStrato.Materiale.CodDisegno, VariantType.String) & "," & _
                        EcDataObj.SqlFormatField(lstrIMGPath, VariantType.String) & "," & _
                        EcDataObj.SqlFormatField(lStrato.Materiale.CodPannello, VariantType.String) & "," & _
                        EcDataObj.SqlFormatField(lStrato.Materiale.PassoMin, VariantType.Integer) & "," & _
                        EcDataObj.SqlFormatField(lStrato.Materiale.PassoMax, VariantType.Integer) & "," & _
                        EcDataObj.SqlFormatField(lStrato.Materiale.PassoStep, VariantType.Integer) & _
                        ")")

                        mobjMsg.Message(mstrMsg)
                    Next
                    lSt = Nothing
                End If
            Next

            'Registrazioni tabella "Zone"
            For Each lZona As ECT1Engine.ZonaClimatizzata In mobjProgetto.ZoneClimatizzate

                ' One [Zone] row per climatized zone, with the zone number stored as both NR_Zona
                ' and ID_Zona and NR_Zone_Simili fixed at 1; Locali_Gen.ID_Zona and
                ' Ris_Zone_CCR.ID_ZONA use the same number, not the zone key.
                mstrMsg = EcDataObj.EcSqlExec(mconAsson, _
                    "INSERT INTO [Zone] " & _
                    "(NR_Zona,ID_Zona,NR_Zone_Simili) " & _
                    "VALUES (" & _
                        EcDataObj.SqlFormatField(lZona.Numero, VariantType.Long) & "," & _
                        EcDataObj.SqlFormatField(lZona.Numero, VariantType.Long) & ",1)")
                mobjMsg.Message(mstrMsg)

                ' The zone's energy results are found by its key, while its rows are written under
                ' its number; the returned list holds per-month entries that are looked up by
                ' Mese.
                Dim lLstCalcEnergyResMesi As Valvano.EcBindingList(Of ECT1Engine.Energia_invernale_estiva.CalcEnergy.DtEnergyZoneResMese) = mobjProgetto.CalcEnergyWin.Results.GetItem("KeyZona", lZona.Key).Results
                Dim lMese As ECClima.eMesi
                Dim lResMese As ECT1Engine.Energia_invernale_estiva.CalcEnergy.DtEnergyZoneResMese
                ' The loop covers the months from Gennaio to Dicembre, so each zone gets exactly
                ' twelve rows whatever the results contain.
                For lMese = ECClima.eMesi.Gennaio To ECClima.eMesi.Dicembre
                    lResMese = lLstCalcEnergyResMesi.GetItem("Mese", lMese)
                    ' A month with no entry still gets a row, with GIORNO and Qh set to 0.
                    ' Example: results only for January to April and October to December still
                    ' write twelve rows, five of them zero.
                    If lResMese Is Nothing Then
                        mstrMsg = EcDataObj.EcSqlExec(mconAsson, _
                            "INSERT INTO Ris_Zone_CCR " & _
                            "(ID_ZONA,MESE,GIORNO,Qh) " & _
                            "VALUES (" & _
                                EcDataObj.SqlFormatField(lZona.Numero, VariantType.Long) & "," & _
                                EcDataObj.SqlFormatField(lMese, VariantType.Long) & "," & _
                                EcDataObj.SqlFormatField(0, VariantType.Single) & "," & _
                                EcDataObj.SqlFormatField(0, VariantType.Single) & _
                          ")")
                    Else
                        ' Otherwise GIORNO takes the month's ggMese and Qh its Qht.
                        mstrMsg = EcDataObj.EcSqlExec(mconAsson, _
                            "INSERT INTO Ris_Zone_CCR " & _
                            "(ID_ZONA,MESE,GIORNO,Qh) " & _
                            "VALUES (" & _
                                EcDataObj.SqlFormatField(lZona.Numero, VariantType.Long) & "," & _
                                EcDataObj.SqlFormatField(lMese, VariantType.Long) & "," & _
                                EcDataObj.SqlFormatField(lResMese.ggMese, VariantType.Single) & "," & _
                                EcDataObj.SqlFormatField(lResMese.Qht, VariantType.Single) & _
                          ")")
                    End If
                    mobjMsg.Message(mstrMsg)

                Next

                lLstCalcEnergyResMesi = Nothing


            Next

            ' The room list is kept in a field because importEcCadEngine searches it later for the
            ' rooms that CAD groups refer to.
            mlstLocaliClimatizzati = mobjProgetto.LocaliClimatizzati()

            'Registrazioni tabella "Locali"
            For Each lLocale As ECT1Engine.LocaleClimatizzato In mlstLocaliClimatizzati

                ' Math.Max keeps the largest key seen, so the CAD import can number its new rooms
                ' above every project room.
                mintLastRoomKey = Math.Max(mintLastRoomKey, lLocale.Key)

                ' Descrizione is cut to 50 characters with Left to fit TEXT(50). Tipo_Calcolo is
                ' written as a ready-quoted literal: '' for NonClimatizzato, 'I' for Invernale and
                ' 'E' for any other value.
                mstrMsg = EcDataObj.EcSqlExec(mconAsson, _
                    "INSERT INTO Locali_Gen " & _
                    "(ID_Zona,ID_Locale,Progr,Descrizione,Tipo_Calcolo,Altezza,Superf_Pianta_Calc) " & _
                    "VALUES (" & _
                        EcDataObj.SqlFormatField(lLocale.ZonaClimatizzata.Numero, VariantType.Long) & "," & _
                        EcDataObj.SqlFormatField(lLocale.Key, VariantType.Long) & "," & _
                        EcDataObj.SqlFormatField(lLocale.Numero, VariantType.Long) & "," & _
                        EcDataObj.SqlFormatField(Left(lLocale.Descrizione, 50), VariantType.String) & "," & _
                        IIf(lLocale.CalcoloIE = ECT1Engine.Energia_invernale_estiva.eCalcIE.NonClimatizzato, "''", IIf(lLocale.CalcoloIE = ECT1Engine.Energia_invernale_estiva.eCalcIE.Invernale, "'I'", "'E'")) & "," & _
                        EcDataObj.SqlFormatField(lLocale.Hn, VariantType.Single) & "," & _
                        EcDataObj.SqlFormatField(lLocale.SPn, VariantType.Single) & _
                  ")")
                mobjMsg.Message(mstrMsg)

                ' Locali_Est takes the room's Cooling.TempIntBSecco and Cooling.N_e under the room
                ' key.
                mstrMsg = EcDataObj.EcSqlExec(mconAsson, _
                        "INSERT INTO Locali_Est " & _
                        "(ID_Locale,Temp_Int_BA,Ricambi) " & _
                        "VALUES (" & _
                            EcDataObj.SqlFormatField(lLocale.Key, VariantType.Long) & "," & _
                            EcDataObj.SqlFormatField(lLocale.Cooling.TempIntBSecco, VariantType.Single) & "," & _
                            EcDataObj.SqlFormatField(lLocale.Cooling.N_e, VariantType.Single) & _
                      ")")
                mobjMsg.Message(mstrMsg)

                ' Winter power results are looked up per room by key; a room without results still
                ' gets its Locali_Inv row, with θint_p and every load set to 0.
                Dim lCalcInvLocRes As ECT1Engine.Potenza_invernale.CalcPowerWin.DtPowerRoomRes =
                            mobjProgetto.CalcPowerWin.Rooms.GetItem("KeyLoc", lLocale.Key)
                If lCalcInvLocRes Is Nothing Then
                    mstrMsg = EcDataObj.EcSqlExec(mconAsson, _
                        "INSERT INTO Locali_Inv " & _
                        "(ID_Locale,Temp_Int,Qa,Qt,Qu,Qgr,Qv,Qz,Qn) " & _
                        "VALUES (" & _
                            EcDataObj.SqlFormatField(lLocale.Key, VariantType.Long) & "," & _
                            EcDataObj.SqlFormatField(lLocale.Heating.θint_p, VariantType.Single) & "," & _
                            EcDataObj.SqlFormatField(0, VariantType.Single) & "," & _
                            EcDataObj.SqlFormatField(0, VariantType.Single) & "," & _
                            EcDataObj.SqlFormatField(0, VariantType.Single) & "," & _
                            EcDataObj.SqlFormatField(0, VariantType.Single) & "," & _
                            EcDataObj.SqlFormatField(0, VariantType.Single) & "," & _
                            EcDataObj.SqlFormatField(0, VariantType.Single) & "," & _
                            EcDataObj.SqlFormatField(0, VariantType.Single) & _
                      ")")
                Else
                    ' Losses are regrouped into the Locali_Inv columns: Qu is ΦtrU plus ΦtrN, Qv
                    ' is Φve plus Φrh, Qz is always 0 and Qn repeats ΦtrN, so ΦtrN appears in both
                    ' Qu and Qn. Example: ΦtrU 120 and ΦtrN 30 give Qu 150 and Qn 30.
                    mstrMsg = EcDataObj.EcSqlExec(mconAsson, _
                        "INSERT INTO Locali_Inv " & _
                        "(ID_Locale,Temp_Int,Qa,Qt,Qu,Qgr,Qv,Qz,Qn) " & _
                        "VALUES (" & _
                            EcDataObj.SqlFormatField(lLocale.Key, VariantType.Long) & "," & _
                            EcDataObj.SqlFormatField(lLocale.Heating.θint_p, VariantType.Single) & "," & _
                            EcDataObj.SqlFormatField(lCalcInvLocRes.ΦtrA, VariantType.Single) & "," & _
                            EcDataObj.SqlFormatField(lCalcInvLocRes.ΦtrT, VariantType.Single) & "," & _
                            EcDataObj.SqlFormatField(lCalcInvLocRes.ΦtrU + lCalcInvLocRes.ΦtrN, VariantType.Single) & "," & _
                            EcDataObj.SqlFormatField(lCalcInvLocRes.ΦtrG, VariantType.Single) & "," & _
                            EcDataObj.SqlFormatField(lCalcInvLocRes.Φve + lCalcInvLocRes.Φrh, VariantType.Single) & "," & _
                            EcDataObj.SqlFormatField(0, VariantType.Single) & "," & _
                            EcDataObj.SqlFormatField(lCalcInvLocRes.ΦtrN, VariantType.Single) & _
                      ")")
                End If
                mobjMsg.Message(mstrMsg)

                ' rimossi i riferimenti a lCalcInvLocRes '
                lCalcInvLocRes = Nothing

            Next


            ' Summer results are written only when AbilEstPot is set; the CAD import checks the
            ' same flag before writing its own Ris_Locali_Est rows, which read the results
            ' computed here.
            If mobjProgetto.PrjSettings.AbilEstPot Then
                'Registrazioni tabella "Ris_Locali_Est"
                If mobjProgetto.CalcPowerSum.TableLib Is Nothing Then
                    ' A missing TableLib gets a default instance before Compute is called.
                    mobjProgetto.CalcPowerSum.TableLib = New ECT1Engine.Potenza_estiva.DatiCalcoloPotenzaEstiva()
                End If

                ' Calcolo (senza visualizzazione) '
                Dim lstrMsg As String = ""
                ' A failing summer calculation takes the early exit even though all tables above
                ' are already filled; its text uses a local buffer rather than mstrMsg.
                If Not mobjProgetto.CalcPowerSum.Compute(mobjProgetto, lstrMsg) Then
                    mobjMsg.Message(lstrMsg)
                    GoTo ExitConvert
                End If

                ' One row per month result and per room in it: the hour OraMaxCarico with
                ' QglSMaxCarico, QglLMaxCarico and QglMaxCarico at that hour, under the room key.
                For Each Mese As ECT1Engine.Potenza_estiva.CMeseRis In mobjProgetto.CalcPowerSum.MesiRisultati
                    For Each lCalcEstLocRes As ECT1Engine.Potenza_estiva.CLocaleRis In Mese.LocaliEdificio

                        mstrMsg = EcDataObj.EcSqlExec(mconAsson, _
                            "INSERT INTO Ris_Locali_Est " & _
                            "(ID_Locale,Mese,Ora,Qs,Ql,Qg) " & _
                            "VALUES (" & _
                                EcDataObj.SqlFormatField(lCalcEstLocRes.Locale.Key, VariantType.Long) & "," & _
                                EcDataObj.SqlFormatField(Mese.Mese, VariantType.Long) & "," & _
                                EcDataObj.SqlFormatField(lCalcEstLocRes.OraMaxCarico, VariantType.Long) & "," & _
                                EcDataObj.SqlFormatField(lCalcEstLocRes.QglSMaxCarico, VariantType.Single) & "," & _
                                EcDataObj.SqlFormatField(lCalcEstLocRes.QglLMaxCarico, VariantType.Single) & "," & _
                                EcDataObj.SqlFormatField(lCalcEstLocRes.QglMaxCarico, VariantType.Single) & _
                          ")")
                        mobjMsg.Message(mstrMsg)

                    Next

                Next

            End If


            ' Floors and rooms are only imported on a full conversion; otherwise Convert keeps its
            ' default return value of 0.
            If blnFullConversion Then

                ' The presence of the CAD file decides the source of floors and rooms; either way
                ' the result becomes Convert's return value, and the CAD import always returns 0.
                If System.IO.File.Exists(EcSystem.AddSlash(vstrSourcePath) & DWG_ECCADENGINE) Then
                    Convert = importEcCadEngine(vstrSourcePath, blnReportMessage)

                Else
                    ' Without the CAD file, floors and rooms are copied from Ec700IG.mdb; a -1
                    ' from it is returned as is, after the closing steps below.
                    Convert = importDbCadIG(vstrSourcePath)

                End If

            End If

            ' The source connection is closed only after the import, and Asson.dat after that,
            ' since both import methods write through mconAsson.
            mclsMdb.CloseConnection()

            Call EcDataObj.EcObjClose(mconAsson)

        End With

        ' Exit Function keeps the normal path from running into the early-exit and error code
        ' below.
        Exit Function

' Every failure before the full conversion ends here and returns 1. The job connection is closed
' too when it was created.
ExitConvert:
        If Not mclsMdb Is Nothing Then
            mclsMdb.CloseConnection()
        End If
        Call EcDataObj.EcObjClose(mconAsson)

        Return 1

ErrorHandler:
        ' ErrNext receives the error and the method name: True resumes at the statement after the
        ' failing one, while False falls through to Resume, which runs the failing statement
        ' again.
        If mobjMsg.ErrNext(Err, "Convert") Then
            Resume Next
        End If
        Resume

    End Function

    ''' <summary>
    ''' Copies igDatiPiano and then ecgLocali row by row from Ec700IG.mdb in the source folder into
    ''' the tables of the same name in Asson.dat, reading each source table forward-only in a fixed
    ''' order. It returns -1 when the source cannot be opened or when any insert reports an error,
    ''' and 0 otherwise; a source table that cannot be read is skipped and the copy goes on. It
    ''' needs mconAsson open, the target tables created and mobjMsg set up, all done by Convert.
    ''' </summary>
    Friend Function importDbCadIG(ByVal vstrSourcePath As String) As Integer

        Dim lconDbSource As New OleDbConnection()
        Dim lrdrSource As OleDbDataReader = Nothing

        ' Only ErrOpen counts as failure here; nothing has been copied yet when it returns -1.
        If EcDataObj.EcDatabase(lconDbSource, EcSystem.AddSlash(vstrSourcePath) & "Ec700IG.mdb", , , mstrMsg) = EcDataObj.eDataErr.ErrOpen Then
            ' Apre database e visualizza messaggio in caso di errore se restituito
            mobjMsg.Message("Errore in apertura lavoro v8 (IG)." & vbCr & mstrMsg, "x")
            Return -1
        End If

        ' Importa la griglia '

        Dim eRet As EcDataObj.eDataErr

        ' Floors are read ordered by PIANO, and the open result text is passed to the message
        ' object whether or not the query failed.
        eRet = EcDataObj.EcForwardOnly(lrdrSource, "SELECT * FROM igDatiPiano ORDER BY PIANO", lconDbSource, mstrMsg)
        mobjMsg.Message(mstrMsg)

        Dim strSqlIns As String
        ' When the floor reader could not be opened the floor copy is skipped, but the room copy
        ' below is still attempted.
        If eRet <> EcDataObj.eDataErr.ErrOpen Then
            Do While lrdrSource.Read
                strSqlIns = "INSERT INTO igDatiPiano (ID_PIANO, PIANO, DESCRIZIONE, ALTEZZA, UniMisura, DimXSfondo, DimYSfondo, BaseXSfondo, BaseYSfondo, StepXGriglia, StepYGriglia, DwgSfondo, BmpSfondo, SnapXGriglia, SnapYGriglia) VALUES (" & _
                    EcDataObj.SqlFormatField(lrdrSource("ID_PIANO"), VariantType.Integer) & ", " & _
                    EcDataObj.SqlFormatField(lrdrSource("PIANO"), VariantType.Integer) & ", " & _
                    EcDataObj.SqlFormatField(lrdrSource("DESCRIZIONE"), VariantType.String) & "," & _
                    EcDataObj.SqlFormatField(lrdrSource("ALTEZZA"), VariantType.Double) & "," & _
                    EcDataObj.SqlFormatField(lrdrSource("UniMisura"), VariantType.Double) & "," & _
                    EcDataObj.SqlFormatField(lrdrSource("DimXSfondo"), VariantType.Double) & "," & _
                    EcDataObj.SqlFormatField(lrdrSource("DimYSfondo"), VariantType.Double) & "," & _
                    EcDataObj.SqlFormatField(lrdrSource("BaseXSfondo"), VariantType.Double) & "," & _
                    EcDataObj.SqlFormatField(lrdrSource("BaseYSfondo"), VariantType.Double) & "," & _
                    EcDataObj.SqlFormatField(lrdrSource("StepXGriglia"), VariantType.Double) & "," & _
                    EcDataObj.SqlFormatField(lrdrSource("StepYGriglia"), VariantType.Double) & "," & _
                    EcDataObj.SqlFormatField(lrdrSource("DwgSfondo"), VariantType.String) & "," & _
                    EcDataObj.SqlFormatField(lrdrSource("BmpSfondo"), VariantType.String) & "," & _
                    EcDataObj.SqlFormatField(lrdrSource("SnapXGriglia"), VariantType.Double) & "," & _
                    EcDataObj.SqlFormatField(lrdrSource("SnapYGriglia"), VariantType.Double) & ")"
                ' Each source value goes through SqlFormatField with the column's type: Integer
                ' for keys and floor numbers, Double for the REAL measures and String for text.
                mstrMsg = EcDataObj.EcSqlExec(mconAsson, strSqlIns)
                ' A non-empty result means the insert failed; reader and source connection are
                ' closed before returning -1, and rows copied so far stay in Asson.dat.
                If Not String.IsNullOrEmpty(mstrMsg) Then
                    mobjMsg.Message(mstrMsg)
                    EcDataObj.EcObjClose(lrdrSource)
                    EcDataObj.EcObjClose(lconDbSource)
                    Return -1
                End If
            Loop
        End If
        ' The floor reader is closed before the same variable is reused for the room query.
        EcDataObj.EcObjClose(lrdrSource)

        ' Importa gli oggetti "Tabstrip" '

        eRet = EcDataObj.EcForwardOnly(lrdrSource, "SELECT * FROM ecgLocali ORDER BY ID_PIANO, ID", lconDbSource, mstrMsg)
        ' Rooms are read ordered by floor and then ID, the same pair that forms the target table's
        ' primary key.
        mobjMsg.Message(mstrMsg)

        If eRet <> EcDataObj.eDataErr.ErrOpen Then
            Do While lrdrSource.Read

                ' ID is copied as text; a repeated (ID_PIANO, ID) pair fails on the target key and
                ' ends the copy with -1.
                strSqlIns = "INSERT INTO ecgLocali (ID_PIANO, ID, ZONA, LOCALE, DESCRIZIONE) VALUES (" & _
                    EcDataObj.SqlFormatField(lrdrSource("ID_PIANO"), VariantType.Integer) & ", " & _
                    EcDataObj.SqlFormatField(lrdrSource("ID"), VariantType.String) & ", " & _
                    EcDataObj.SqlFormatField(lrdrSource("ZONA"), VariantType.Integer) & ", " & _
                    EcDataObj.SqlFormatField(lrdrSource("LOCALE"), VariantType.Integer) & ", " & _
                    EcDataObj.SqlFormatField(lrdrSource("DESCRIZIONE"), VariantType.String) & ")"
                mstrMsg = EcDataObj.EcSqlExec(mconAsson, strSqlIns)
                If Not String.IsNullOrEmpty(mstrMsg) Then
                    mobjMsg.Message(mstrMsg)
                    EcDataObj.EcObjClose(lrdrSource)
                    EcDataObj.EcObjClose(lconDbSource)
                    Return -1
                End If

            Loop
        End If
        Call EcDataObj.EcObjClose(lrdrSource)

        Call EcDataObj.EcObjClose(lconDbSource)

        ' Reaching this point means every row read was inserted, even when one source table could
        ' not be opened.
        Return 0

    End Function

    ''' <summary>
    ''' Exports the CAD drawing through the CAD engine and writes its floors and rooms to
    ''' igDatiPiano and ecgLocali, adding calculation rows for each CAD room that belongs to a group
    ''' of a calculated room. The engine first receives the project's thermal and shadow structures
    ''' and then returns one entry per floor with its rooms. Any failure raises an exception that is
    ''' caught and shown, leaving rows already written; the method always returns 0. It needs
    ''' mobjProgetto, mlstLocaliClimatizzati, mconAsson and mobjMsg as Convert leaves them, plus the
    ''' summer results when AbilEstPot is set.
    ''' </summary>
    Friend Function importEcCadEngine( _
        ByVal vstrSourcePath As String, _
        ByVal blnReportMessage As Boolean _
        ) As Integer

        Dim lstrPathNameEcCad As String = EcSystem.AddSlash(vstrSourcePath) & DWG_ECCADENGINE

        ' Buffer the engine writes its error text into; its content becomes the exception message
        ' when initialisation or export fails.
        Dim sb As New Text.StringBuilder(256)

        Dim lEcCadPrj As EcCadEngineLib.EcCadProject = New EcCadEngineLib.EcCadProject()
        ' Declared outside Try so that the form can still be disposed after the Catch.
        Dim lfrm As System.Windows.Forms.Form = Nothing
        Dim llstPiani As List(Of EcCadEngineLib.EcCadEngine.ecIgDatiPiano611)

        Try

            ' Possibilità della presenza di più piani => cancella le directory '
            Dim nDir As Integer
            ' Every PIANO* subfolder of the source folder is deleted before the engine starts, so
            ' none is left over when the export runs.
            Dim myDir() As String = System.IO.Directory.GetDirectories(vstrSourcePath, "PIANO*")

            For nDir = 0 To myDir.Length - 1
                EcSystem.DirKill(myDir(nDir))
            Next ' nDir As Integer

            ' The engine starts with default settings; a False result becomes an exception
            ' carrying the engine's text.
            If Not EcCadEngineLib.EcCadEngine.ecInitializeCAD(New EcCadEngineLib.EcCadEngine.ecEngineSettings(), sb) Then
                Throw New Exception(sb.ToString())
            End If

            ' Inizializza la struttura Termica sul progetto corrente '
            Me.initializeThermStructures(mobjProgetto, lEcCadPrj)

            ' Inizializza la struttura degli ombreggiamenti '
            Me.initializeShadowStructures(mobjProgetto, lEcCadPrj)

            ' Import del DB del Progetto in .Ec. Crea lista degli oggetti importati '
            lfrm = New System.Windows.Forms.Form()
            ' The form created above is never shown; only its window handle goes to the export,
            ' which fills llstPiani with one entry per floor.
            llstPiani = New List(Of EcCadEngineLib.EcCadEngine.ecIgDatiPiano611)()
            If Not EcCadEngineLib.EcCadEngine.ecExport2EC611(lstrPathNameEcCad, lEcCadPrj.ThermStructures, lEcCadPrj.ShadowsStructures, lfrm.Handle, DBCDLL_FILENAME, vstrSourcePath, llstPiani, sb) Then
                Throw New Exception(sb.ToString())
            End If

            ' Warning flags gathered over all floors and rooms and shown once at the end.
            Dim addSurvey As Boolean = False
            Dim addGroup As Boolean = False
            For Each objPiano As EcCadEngineLib.EcCadEngine.ecIgDatiPiano611 In llstPiani

                ' Both background image paths are written as empty strings for every floor.
                Dim strIgIMGPath As String = String.Empty
                Dim strIgIMGPathIC As String = String.Empty

                ' ID_PIANO and PIANO both take the floor number Nr and the name is cut to 50
                ' characters; the primary key on ID_PIANO makes a repeated Nr fail, which throws
                ' just below.
                mstrMsg = EcDataObj.EcSqlExec(mconAsson, _
                    "INSERT INTO igDatiPiano (ID_PIANO, PIANO, DESCRIZIONE, ALTEZZA, UniMisura, DimXSfondo, DimYSfondo, BaseXSfondo, BaseYSfondo, StepXGriglia, StepYGriglia, DwgSfondo, BmpSfondo, SnapXGriglia, SnapYGriglia) VALUES (" & _
                            EcDataObj.SqlFormatField(objPiano.Nr, VariantType.Integer) & "," & _
                            EcDataObj.SqlFormatField(objPiano.Nr, VariantType.Integer) & "," & _
                            EcDataObj.SqlFormatField(objPiano.Name.Substring(0, Math.Min(50, objPiano.Name.Length)), VariantType.String) & "," & _
                            EcDataObj.SqlFormatField(objPiano.Height, VariantType.Double) & "," & _
                            EcDataObj.SqlFormatField(objPiano.UM, VariantType.Double) & "," & _
                            EcDataObj.SqlFormatField(objPiano.DimX, VariantType.Double) & "," & _
                            EcDataObj.SqlFormatField(objPiano.DimY, VariantType.Double) & "," & _
                            EcDataObj.SqlFormatField(objPiano.PosX, VariantType.Double) & "," & _
                            EcDataObj.SqlFormatField(objPiano.PosY, VariantType.Double) & "," & _
                            EcDataObj.SqlFormatField(objPiano.StepGrigliaX, VariantType.Double) & "," & _
                            EcDataObj.SqlFormatField(objPiano.StepGrigliaY, VariantType.Double) & "," & _
                            EcDataObj.SqlFormatField(strIgIMGPath, VariantType.String) & "," & _
                            EcDataObj.SqlFormatField(strIgIMGPathIC, VariantType.String) & "," & _
                            EcDataObj.SqlFormatField(objPiano.SnapGrigliaX, VariantType.Double) & "," & _
                            EcDataObj.SqlFormatField(objPiano.SnapGrigliaY, VariantType.Double) & _
                            ")")

                If Not String.IsNullOrEmpty(mstrMsg) Then
                    Throw New Exception(mstrMsg)
                End If

                ' A floor without a room list only gets its igDatiPiano row.
                If Not objPiano.RoomsLst Is Nothing Then
                    For Each objLoc As EcCadEngineLib.EcCadEngine.ecIgDatiLocale611 In objPiano.RoomsLst

                        ' Rooms in ConnectedByHoles, Connected2 or ConnectedByHoles2 status set
                        ' the addSurvey warning; any other status changes nothing.
                        Select Case objLoc.Status
                            Case EcCadEngineLib.EcCadEngine.ecIgDatiLocale611.eStatus.ConnectedByHoles _
                                 , EcCadEngineLib.EcCadEngine.ecIgDatiLocale611.eStatus.Connected2, EcCadEngineLib.EcCadEngine.ecIgDatiLocale611.eStatus.ConnectedByHoles2

                                addSurvey = True

                            Case Else

                        End Select

                        ' The room Id is written as uppercase hexadecimal text, so 255 becomes FF
                        ' and 4096 becomes 1000; this text is the ID stored in ecgLocali.
                        Dim strRoomId As String = objLoc.Id.ToString("x").ToUpper()
                        mstrMsg = EcDataObj.EcSqlExec(mconAsson, _
                            "INSERT INTO ecgLocali (ID_PIANO, ID, ZONA, LOCALE, DESCRIZIONE) VALUES (" & _
                                    EcDataObj.SqlFormatField(objPiano.Nr, VariantType.Integer) & "," & _
                                    EcDataObj.SqlFormatField(strRoomId, VariantType.String) & "," & _
                                    EcDataObj.SqlFormatField(objLoc.ZoneNumber, VariantType.Integer) & "," & _
                                    EcDataObj.SqlFormatField(objLoc.RoomNumber, VariantType.Integer) & "," & _
                                    EcDataObj.SqlFormatField(objLoc.Name.Substring(0, Math.Min(50, objLoc.Name.Length)), VariantType.String) & _
                                    ")")

                        If Not String.IsNullOrEmpty(mstrMsg) Then
                            Throw New Exception(mstrMsg)
                        End If

                        ' Esporta la tabella di corrispondenza con il DB dei calcoli '
                        If objLoc.RoomGroupNumber > 0 Then
                            ' A room with RoomGroupNumber above 0 is matched to the first
                            ' calculated room in the same zone whose Numero equals that group
                            ' number; without a match only the ecgLocali row is written.
                            Dim objSelRoom As ECT1Engine.LocaleClimatizzato = _
                                Linq.Enumerable.FirstOrDefault(mlstLocaliClimatizzati, Function(objRoom As ECT1Engine.LocaleClimatizzato) objRoom.NumeroZona = objLoc.ZoneNumber AndAlso objRoom.Numero = objLoc.RoomGroupNumber)
                            If Not objSelRoom Is Nothing Then

                                addGroup = True
                                ' Each matched CAD room gets a fresh key one above the highest
                                ' used so far, and all the calculation rows below use that key.
                                mintLastRoomKey += 1
                                ' Locali_Gen takes zone, number, name, height and net area from
                                ' the CAD room and only Tipo_Calcolo from the matched room, using
                                ' the same '', 'I', 'E' rule as Convert.
                                mstrMsg = EcDataObj.EcSqlExec(mconAsson, _
                                    "INSERT INTO Locali_Gen " & _
                                    "(ID_Zona,ID_Locale,Progr,Descrizione,Tipo_Calcolo,Altezza,Superf_Pianta_Calc) " & _
                                    "VALUES (" & _
                                        EcDataObj.SqlFormatField(objLoc.ZoneNumber, VariantType.Long) & "," & _
                                        EcDataObj.SqlFormatField(mintLastRoomKey, VariantType.Long) & "," & _
                                        EcDataObj.SqlFormatField(objLoc.RoomNumber, VariantType.Long) & "," & _
                                        EcDataObj.SqlFormatField(objLoc.Name.Substring(0, Math.Min(objLoc.Name.Length, 50)), VariantType.String) & "," & _
                                        IIf(objSelRoom.CalcoloIE = ECT1Engine.Energia_invernale_estiva.eCalcIE.NonClimatizzato, "''", IIf(objSelRoom.CalcoloIE = ECT1Engine.Energia_invernale_estiva.eCalcIE.Invernale, "'I'", "'E'")) & "," & _
                                        EcDataObj.SqlFormatField(objLoc.Height, VariantType.Single) & "," & _
                                        EcDataObj.SqlFormatField(objLoc.NetArea, VariantType.Single) & _
                                  ")")

                                If Not String.IsNullOrEmpty(mstrMsg) Then
                                    Throw New Exception(mstrMsg)
                                End If

                                ' Only the internal temperature comes from the matched room;
                                ' Ricambi is written as 0.
                                mstrMsg = EcDataObj.EcSqlExec(mconAsson, _
                                        "INSERT INTO Locali_Est " & _
                                        "(ID_Locale,Temp_Int_BA,Ricambi) " & _
                                        "VALUES (" & _
                                            EcDataObj.SqlFormatField(mintLastRoomKey, VariantType.Long) & "," & _
                                            EcDataObj.SqlFormatField(objSelRoom.Cooling.TempIntBSecco, VariantType.Single) & "," & _
                                            EcDataObj.SqlFormatField(0, VariantType.Single) & _
                                      ")")

                                If Not String.IsNullOrEmpty(mstrMsg) Then
                                    Throw New Exception(mstrMsg)
                                End If

                                ' Only Temp_Int is copied from the matched room; every load column
                                ' is 0.
                                mstrMsg = EcDataObj.EcSqlExec(mconAsson, _
                                    "INSERT INTO Locali_Inv " & _
                                    "(ID_Locale,Temp_Int,Qa,Qt,Qu,Qgr,Qv,Qz,Qn) " & _
                                    "VALUES (" & _
                                        EcDataObj.SqlFormatField(mintLastRoomKey, VariantType.Long) & "," & _
                                        EcDataObj.SqlFormatField(objSelRoom.Heating.θint_p, VariantType.Single) & "," & _
                                        EcDataObj.SqlFormatField(0, VariantType.Single) & "," & _
                                        EcDataObj.SqlFormatField(0, VariantType.Single) & "," & _
                                        EcDataObj.SqlFormatField(0, VariantType.Single) & "," & _
                                        EcDataObj.SqlFormatField(0, VariantType.Single) & "," & _
                                        EcDataObj.SqlFormatField(0, VariantType.Single) & "," & _
                                        EcDataObj.SqlFormatField(0, VariantType.Single) & "," & _
                                        EcDataObj.SqlFormatField(0, VariantType.Single) & _
                                  ")")

                                If Not String.IsNullOrEmpty(mstrMsg) Then
                                    Throw New Exception(mstrMsg)
                                End If

                                ' Summer rows for the new key are written only for months in which
                                ' the matched room has a result in CalcPowerSum, which Convert
                                ' computed under the same flag.
                                If mobjProgetto.PrjSettings.AbilEstPot Then
                                    For Each lCalcEstMesi As ECT1Engine.Potenza_estiva.CMeseRis In mobjProgetto.CalcPowerSum.MesiRisultati
                                        Dim lCalcEstLocRes As ECT1Engine.Potenza_estiva.CLocaleRis _
                                            = Linq.Enumerable.FirstOrDefault(lCalcEstMesi.LocaliEdificio, Function(objRoom As ECT1Engine.Potenza_estiva.CLocaleRis) objRoom.KeyLocale = objSelRoom.Key)
                                        If Not lCalcEstLocRes Is Nothing Then

                                            ' The peak hour is copied from the matched room, but
                                            ' the three load columns are 0.
                                            mstrMsg = EcDataObj.EcSqlExec(mconAsson, _
                                                "INSERT INTO Ris_Locali_Est " & _
                                                "(ID_Locale,Mese,Ora,Qs,Ql,Qg) " & _
                                                "VALUES (" & _
                                                    EcDataObj.SqlFormatField(mintLastRoomKey, VariantType.Long) & "," & _
                                                    EcDataObj.SqlFormatField(lCalcEstMesi.Mese, VariantType.Long) & "," & _
                                                    EcDataObj.SqlFormatField(lCalcEstLocRes.OraMaxCarico, VariantType.Long) & "," & _
                                                    EcDataObj.SqlFormatField(0, VariantType.Single) & "," & _
                                                    EcDataObj.SqlFormatField(0, VariantType.Single) & "," & _
                                                    EcDataObj.SqlFormatField(0, VariantType.Single) & _
                                              ")")

                                            If Not String.IsNullOrEmpty(mstrMsg) Then
                                                Throw New Exception(mstrMsg)
                                            End If

                                        End If
                                    Next

                                End If

                            End If ' If Not objSelRoom Is Nothing Then
                        End If ' If objLoc.RoomGroupNumber > 0 Then

                    Next ' objLoc As EcCadEngineLib.EcCadEngine.ecIgDatiLocale611 In objPiano.RoomsLst
                End If 'If Not objPiano.RoomsLst Is Nothing Then

            Next ' objPiano As EcCadEngineLib.EcCadEngine.ecIgDatiPiano611 In llstPiani

            ' The warning box is built from resource strings, a header and then one line per flag
            ' that was set, and is skipped when blnReportMessage is False or neither flag is set.
            If blnReportMessage Then
                If addGroup OrElse addSurvey Then
                    Dim strWarnList As String = My.Resources.strWarningHead
                    If addSurvey Then
                        strWarnList &= vbNewLine & My.Resources.strWarningHole
                    End If
                    If addGroup Then
                        strWarnList &= vbNewLine & My.Resources.strWarningGroup
                    End If
                    MsgBox(strWarnList)
                End If
            End If

        Catch ex As Exception

            ' The full exception text goes to the message object; rows already inserted stay and
            ' the method still returns 0.
            mobjMsg.Message(ex.ToString, "x")

        End Try

        ' The structure lists are cleared, the CAD engine terminated and the form that lent its
        ' window handle disposed after both success and failure.
        lEcCadPrj.ThermStructures.Clear()
        lEcCadPrj.ShadowsStructures.Clear()
        lEcCadPrj = Nothing

        ' The engine is terminated on every path, including when initialisation failed or was
        ' never reached.
        Call EcCadEngineLib.EcCadEngine.ecTerminateCAD()
        If Not lfrm Is Nothing Then
            lfrm.Dispose()
        End If
        Return 0

    End Function

    ''' <summary>
    ''' Fills the CAD project's thermal structure list from the project's thermal elements, one
    ''' engine structure per element plus a second copy of kind Finestr in one case. Each element's
    ''' TipoTrasm becomes an engine direction and its TipoElem an engine kind, with unmapped values
    ''' left undefined. Opaque, transparent and thermal bridge elements each get their own engine
    ''' type, and any other element adds nothing.
    ''' </summary>
    Private Sub initializeThermStructures( _
        ByVal vobjProgetto As ECT1Engine.Progetto, _
        ByVal vEcCadPrj As EcCadEngineLib.EcCadProject _
        )

        Dim tipoTrasm As Byte

        ' Cleared first, so calling this again on the same CAD project does not duplicate entries.
        vEcCadPrj.ThermStructures.Clear()

        For Each lTerm As ECT1Engine.ElementoTermico In vobjProgetto.ElementiTermici

            ' Any TipoTrasm not listed below leaves the direction at UndefinedWall.
            tipoTrasm = EcCadEngineLib.EcCadEngine.ecTermStructDirection611.UndefinedWall

            Select Case lTerm.TipoTrasm
                Case Valvano.Stratigrafia.CalcoliStratigrafia.eTipoTrasm.Frontale
                    tipoTrasm = EcCadEngineLib.EcCadEngine.ecTermStructDirection611.Front

                Case Valvano.Stratigrafia.CalcoliStratigrafia.eTipoTrasm.Laterale
                    tipoTrasm = EcCadEngineLib.EcCadEngine.ecTermStructDirection611.Side

                Case Valvano.Stratigrafia.CalcoliStratigrafia.eTipoTrasm.Superiore
                    tipoTrasm = EcCadEngineLib.EcCadEngine.ecTermStructDirection611.Super

                Case Valvano.Stratigrafia.CalcoliStratigrafia.eTipoTrasm.OrizzInt
                    tipoTrasm = EcCadEngineLib.EcCadEngine.ecTermStructDirection611.Bottom

                Case Valvano.Stratigrafia.CalcoliStratigrafia.eTipoTrasm.OrizzEst
                    tipoTrasm = EcCadEngineLib.EcCadEngine.ecTermStructDirection611.Top

                Case Valvano.Stratigrafia.CalcoliStratigrafia.eTipoTrasm.TettoV
                    tipoTrasm = EcCadEngineLib.EcCadEngine.ecTermStructDirection611.Roof

                Case Valvano.Stratigrafia.CalcoliStratigrafia.eTipoTrasm.Piedritto
                    tipoTrasm = EcCadEngineLib.EcCadEngine.ecTermStructDirection611.HalfPillar

                Case Valvano.Stratigrafia.CalcoliStratigrafia.eTipoTrasm.PiedrittoIng
                    tipoTrasm = EcCadEngineLib.EcCadEngine.ecTermStructDirection611.Pillar

            End Select

            ' Every structure is given the same white colour.
            Dim recColor As System.Drawing.Color = System.Drawing.Color.White

            Dim tipoElem As Byte = EcCadEngineLib.EcCadEngine.ecTermStructKind611.Undefined
            Dim tipoElemFinst As Byte = EcCadEngineLib.EcCadEngine.ecTermStructKind611.Undefined

            ' Any TipoElem not listed below leaves the kind Undefined.
            Select Case lTerm.TipoElem
                Case Valvano.Stratigrafia.CalcoliStratigrafia.eTipoElem.Opaco
                    ' PortaOpaca chooses OpaquePorta over Opaque; the cast requires the element to
                    ' be a StrutturaOpaca.
                    tipoElem = CType(IIf((DirectCast(lTerm, ECT1Engine.StrutturaOpaca)).PortaOpaca, EcCadEngineLib.EcCadEngine.ecTermStructKind611.OpaquePorta, EcCadEngineLib.EcCadEngine.ecTermStructKind611.Opaque), Byte)

                Case Valvano.Stratigrafia.CalcoliStratigrafia.eTipoElem.Trasparente
                    tipoElem = EcCadEngineLib.EcCadEngine.ecTermStructKind611.Transparent
                    ' A transparent element facing Front or Roof is marked for a second structure
                    ' of kind Finestr; other directions get no second structure.
                    If tipoTrasm = EcCadEngineLib.EcCadEngine.ecTermStructDirection611.Front OrElse
                        tipoTrasm = EcCadEngineLib.EcCadEngine.ecTermStructDirection611.Roof Then
                        tipoElemFinst = EcCadEngineLib.EcCadEngine.ecTermStructKind611.Finestr
                    End If

                Case Valvano.Stratigrafia.CalcoliStratigrafia.eTipoElem.Cassonetto
                    tipoElem = EcCadEngineLib.EcCadEngine.ecTermStructKind611.RollerShutterBox

                Case Valvano.Stratigrafia.CalcoliStratigrafia.eTipoElem.Ponte
                    tipoElem = EcCadEngineLib.EcCadEngine.ecTermStructKind611.ThermalBridge

                Case Valvano.Stratigrafia.CalcoliStratigrafia.eTipoElem.Sottofinestra
                    tipoElem = EcCadEngineLib.EcCadEngine.ecTermStructKind611.UnderWindow

            End Select

            Dim objStructMain As EcCadEngineLib.EcCadEngine.ecThermStruct = Nothing
            Dim objStructFinst As EcCadEngineLib.EcCadEngine.ecThermStruct = Nothing

            ' Adds single struct '
            If TypeOf lTerm Is ECT1Engine.StrutturaOpaca Then

                ' Thickness is divided by 1000, so 300 becomes 0.3; Ue is passed as Double and
                ' Numero as UInteger.
                objStructMain = New EcCadEngineLib.EcCadEngine.ecStrOp(lTerm.Key, tipoElem, tipoTrasm, CType(lTerm.Numero, UInteger), lTerm.Descrizione, recColor, CDbl(lTerm.Ue), (DirectCast(lTerm, ECT1Engine.StrutturaOpaca)).Spessore / 1000)

                ' The cast refers to the same object as objStructMain, so layers added through it
                ' end up in the structure added to the list.
                Dim objStructOp = CType(objStructMain, EcCadEngineLib.EcCadEngine.ecStrOp)
                ' Layers are passed only when DatiNoti is False; otherwise the structure carries
                ' just its Ue and thickness.
                If Not lTerm.DatiNoti Then
                    For Each lLayer As Valvano.Stratigrafia.Strato In (DirectCast(lTerm, ECT1Engine.StrutturaOpaca)).Stratigrafia
                        objStructOp.Layers.Add(New EcCadEngineLib.EcCadEngine.ecStrOpLayer(lLayer.Spessore / 1000, lLayer.Materiale.Descrizione))

                    Next ' lLayer
                End If

                objStructOp = Nothing
                ' The second structure repeats key, number, description, Ue, thickness and layers
                ' with kind Finestr; tipoElemFinst is only set in the Trasparente branch, so this
                ' requires a StrutturaOpaca whose TipoElem is Trasparente.
                If tipoElemFinst <> EcCadEngineLib.EcCadEngine.ecTermStructKind611.Undefined Then
                    objStructFinst = New EcCadEngineLib.EcCadEngine.ecStrOp(lTerm.Key, tipoElemFinst, tipoTrasm, CType(lTerm.Numero, UInteger), lTerm.Descrizione, recColor, CDbl(lTerm.Ue), (DirectCast(lTerm, ECT1Engine.StrutturaOpaca)).Spessore / 1000)

                    Dim objStructOpFinst = CType(objStructFinst, EcCadEngineLib.EcCadEngine.ecStrOp)
                    If Not lTerm.DatiNoti Then
                        For Each lLayer As Valvano.Stratigrafia.Strato In (DirectCast(lTerm, ECT1Engine.StrutturaOpaca)).Stratigrafia
                            objStructOpFinst.Layers.Add(New EcCadEngineLib.EcCadEngine.ecStrOpLayer(lLayer.Spessore / 1000, lLayer.Materiale.Descrizione))

                        Next ' lLayer
                    End If
                    objStructOpFinst = Nothing

                End If

            ElseIf TypeOf lTerm Is ECT1Engine.StrutturaTrasparente Then

                ' Width L and height H are divided by 100, so 120 becomes 1.2.
                objStructMain = New EcCadEngineLib.EcCadEngine.ecStrTrasp(lTerm.Key, tipoElem, tipoTrasm, CType(lTerm.Numero, UInteger), lTerm.Descrizione, recColor, CDbl(lTerm.Ue), (DirectCast(lTerm, ECT1Engine.StrutturaTrasparente)).L / 100, (DirectCast(lTerm, ECT1Engine.StrutturaTrasparente)).H / 100)

                ' Hsop is scaled the same way to give FanlightHeight.
                CType(objStructMain, EcCadEngineLib.EcCadEngine.ecStrTrasp).FanlightHeight = (DirectCast(lTerm, ECT1Engine.StrutturaTrasparente)).Hsop / 100

                ' Struttura trasparente con eventale sottofinestrato '
                If (DirectCast(lTerm, ECT1Engine.StrutturaTrasparente)).IdSottoF > 0 Then
                    ' The under-window key and height are set only when IdSottoF is above 0.
                    CType(objStructMain, EcCadEngineLib.EcCadEngine.ecStrTrasp).UnderWindowDbKey = (DirectCast(lTerm, ECT1Engine.StrutturaTrasparente)).IdSottoF
                    CType(objStructMain, EcCadEngineLib.EcCadEngine.ecStrTrasp).UnderWindowHeight = (DirectCast(lTerm, ECT1Engine.StrutturaTrasparente)).Hsott / 100
                End If

                ' Struttura trasparente con eventuale cassonetto '
                If (DirectCast(lTerm, ECT1Engine.StrutturaTrasparente)).IdCass > 0 Then
                    ' The roller shutter box key and height likewise need IdCass above 0.
                    CType(objStructMain, EcCadEngineLib.EcCadEngine.ecStrTrasp).RollerShutterBoxDbKey = (DirectCast(lTerm, ECT1Engine.StrutturaTrasparente)).IdCass
                    CType(objStructMain, EcCadEngineLib.EcCadEngine.ecStrTrasp).RollerShutterBoxHeight = (DirectCast(lTerm, ECT1Engine.StrutturaTrasparente)).Hcass / 100
                End If

            ElseIf TypeOf lTerm Is ECT1Engine.PonteTermico Then

                ' Thermal bridges use the base structure type, with no size and no layers.
                objStructMain = New EcCadEngineLib.EcCadEngine.ecThermStruct(lTerm.Key, tipoElem, tipoTrasm, CType(lTerm.Numero, UInteger), lTerm.Descrizione, recColor, CDbl(lTerm.Ue))

            End If

            ' An element of none of the three types leaves objStructMain Nothing and adds no
            ' entry.
            If Not objStructMain Is Nothing Then
                vEcCadPrj.ThermStructures.Add(objStructMain)
            End If

            If Not objStructFinst Is Nothing Then
                vEcCadPrj.ThermStructures.Add(objStructFinst)
            End If

        Next ' lTerm As ECT1Engine.ElementoTermico In vobjProgetto.ElementiTermici

    End Sub

    ''' <summary>
    ''' Replaces the CAD project's shadow list with one entry per shading in the project, carrying
    ''' its key, its number as UInteger and its description; the export in importEcCadEngine
    ''' receives this list.
    ''' </summary>
    Private Sub initializeShadowStructures( _
    ByVal vobjProgetto As ECT1Engine.Progetto, _
    ByVal vEcCadPrj As EcCadEngineLib.EcCadProject _
    )

        vEcCadPrj.ShadowsStructures.Clear()

        For Each lOmb As ECT1Engine.Ombreggiamento In vobjProgetto.Ombreggiamenti()
            vEcCadPrj.ShadowsStructures.Add( _
                New EcCadEngineLib.EcCadEngine.ecShadowStruct(lOmb.Key _
                    , CType(lOmb.Numero, UInteger) _
                    , lOmb.Descrizione))
        Next

    End Sub

    ''' <summary>
    ''' Maps a layer material code to another code depending on the element kind. Codes compare
    ''' case-insensitively: e10 gives e3, e2 or e1 for Opaco, Cassonetto or any other kind; e11 to
    ''' e19 give e6, e5 or e4 in the same way; e20 always gives e7. Any other code comes back
    ''' unchanged in its original case, and vstrCodice must not be Nothing, since ToLower is called
    ''' on it.
    ''' </summary>
    Friend Function GetOldCodStratoFromNewOne(ByVal vstrCodice As String, ByVal veTpElem As Valvano.Stratigrafia.CalcoliStratigrafia.eTipoElem) As String

        ' Lowercasing lets E15 match like e15; every mapped code returned is lowercase.
        Select Case vstrCodice.ToLower
            Case "e10"
                Select Case veTpElem
                    Case Valvano.Stratigrafia.CalcoliStratigrafia.eTipoElem.Opaco
                        Return "e3"
                    Case Valvano.Stratigrafia.CalcoliStratigrafia.eTipoElem.Cassonetto
                        Return "e2"
                    Case Valvano.Stratigrafia.CalcoliStratigrafia.eTipoElem.Trasparente
                        Return "e1"
                    Case Else
                        Return "e1"
                End Select

            ' The nine codes from e11 to e19 share one mapping, so E17 with Cassonetto gives e5
            ' just as e11 does.
            Case "e11", "e12", "e13", "e14", _
                "e15", "e16", "e17", "e18", "e19"
                Select Case veTpElem
                    Case Valvano.Stratigrafia.CalcoliStratigrafia.eTipoElem.Opaco
                        Return "e6"
                    Case Valvano.Stratigrafia.CalcoliStratigrafia.eTipoElem.Cassonetto
                        Return "e5"
                    Case Valvano.Stratigrafia.CalcoliStratigrafia.eTipoElem.Trasparente
                        Return "e4"
                    Case Else
                        Return "e4"
                End Select

            Case "e20"

                Return "e7"

            ' Unmatched codes, such as e1 to e9 or e21, pass through exactly as given.
            Case Else

                Return vstrCodice

        End Select

    End Function

End Class
