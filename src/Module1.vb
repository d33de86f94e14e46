' Imports a batch of document records from an XML file named in the settings and creates each one
' in the database. Main reads each row into the module-level fields below and replaces a document
' id that is already in use with a key from Generate_Key. It then calls insert_dokument, which
' runs a fixed sequence: document row, index-value row, four status rows, two status-history
' entries, a document update, the stored file bytes and a note. The helpers read the current
' record from those shared fields, so they are valid only while Main is processing that record.
' Write_Log needs log file number 1, which Main opens before the loop and closes after it.
Imports System.IO
Module Module1
    ''' <summary>
    ''' Values for the record being processed. Main overwrites them for each XML row, and
    ''' insert_dokument, insert_status and Get_Statusnr read them instead of taking parameters.
    ''' </summary>
    Private dokumentid As String
    Private ersteller As Integer
    Private dokumenttypnr As Integer
    Private Profile As DataTable = New DataTable
    Private Teams As DataTable = New DataTable
    Private bezeichnung As String
    Private subject As String
    Private Partnernr As Integer
    Private erstellt_am As Date
    Private user As Integer

    ''' <summary>
    ''' Writes to file number 1, which Main opens before the first call and closes after the loop,
    ''' so a call outside that window fails. WriteLine puts quotation marks around the string it
    ''' writes.
    ''' </summary>
    Public Sub Write_Log(logentry As String)
        WriteLine(1, Now().ToString("dd.MM.yyyy HH:mm.ss.fff") & ": " & logentry)
    End Sub


    Sub Main()
        FileOpen(1, My.Settings.Logfile, OpenMode.Append)
        Write_Log("Start")


        ' Save_To_DB reads the same setting and builds its own SqlConnection from it instead of
        ' using conn.
        conn.sConnectionString = My.Settings.Connection

        Dim oDS As DataSet = New DataSet

        ' Only the first table of the loaded XML is processed. Main has no error handler, so a
        ' missing column, or a value that CInt or CDate cannot convert, ends the whole run.
        oDS.ReadXml(My.Settings.InputDaten)

        For Each r As DataRow In oDS.Tables(0).Rows

            dokumentid = r("Dokument_id")
            Partnernr = CInt(r("customer_number"))
            subject = r("subject")
            ' Every record gets the fixed creator 9999 as creator, responsible person and mutator.
            ' The value from erstellt_von is used only to name the original author in the note.
            ersteller = 9999
            user = CInt(r("erstellt_von"))
            erstellt_am = CDate(r("erstellt_am"))


            dokumenttypnr = CInt(r("Dokumenttypnr"))
            Write_Log("Dokumentid: " & dokumentid & " Partner:" & Partnernr.ToString & "+Doktyp:" & dokumenttypnr.ToString & " Bez:" & bezeichnung)

            'Dokument bereits vorhanden?
            Dim oDok As New edokadb.clsDokument
            ' Looks up the incoming id first. The code treats any bAktiv whose text is not "Null"
            ' as an existing document and gives the record a freshly generated key.
            oDok.cpMainConnectionProvider = conn
            oDok.sDokumentid = dokumentid
            oDok.SelectOne()
            If oDok.bAktiv.ToString <> "Null" Then
                dokumentid = Generate_Key()
                Write_Log("Neue Dokumentid: " & dokumentid)
            End If

            ' insert_dokument reads dokumentid from the module field, so it uses the replacement
            ' key when one was generated above.
            insert_dokument()

        Next
        FileClose(1)
    End Sub
    ''' <summary>
    ''' Builds "OFFEDK000" followed by the four-digit current year, the counter from
    ''' get_dbkey("dokument") padded with zeros to 8 digits, and one check digit. For counter 123
    ''' the key is "OFFEDK000" + year + "00000123" + digit. The check digit is computed over the
    ''' last 15 characters, which are "000" + year + the padded counter. A counter longer than 8
    ''' digits is not cut, so the key grows and that 15-character window shifts.
    ''' </summary>
    Public Function Generate_Key() As String
        Dim l As Long
        Dim newkey As String
        Dim editstring As String

        Dim nextkey As New edokadb.clsMyKey_Tabelle
        nextkey.cpMainConnectionProvider = conn
        conn.OpenConnection()
        l = nextkey.get_dbkey("dokument")
        conn.CloseConnection(False)
        newkey = "OFFEDK000"
        editstring = Str(Year(Now))
        ' Str puts a leading space before non-negative numbers. This loop and the two below strip
        ' it before concatenating.
        While Microsoft.VisualBasic.Left(editstring, 1) = " "
            editstring = Microsoft.VisualBasic.Right(editstring, Len(editstring) - 1)
        End While
        newkey = newkey & editstring
        editstring = Str(l)
        While Microsoft.VisualBasic.Left(editstring, 1) = " "
            editstring = Microsoft.VisualBasic.Right(editstring, Len(editstring) - 1)
        End While
        While Len(editstring) < 8
            editstring = "0" & editstring
        End While
        newkey = newkey & editstring
        editstring = Pruefziffer(Microsoft.VisualBasic.Right(newkey, 15))
        While Microsoft.VisualBasic.Left(editstring, 1) = " "
            editstring = Microsoft.VisualBasic.Right(editstring, Len(editstring) - 1)
        End While
        newkey = newkey & editstring

        Return newkey
    End Function
    Public Function Pruefziffer(ByVal zahl As String) As String
        Dim PzTable(9, 9) As Integer
        Dim EdTable(9) As Integer
        Dim PzString As String
        Dim StrSave As String
        Dim A As Long
        Dim B As Long
        Dim I As Long
        Dim K As Long

        PzString = "0,9,4,6,8,2,7,1,3,5"

        StrSave = PzString

        For I = 0 To UBound(PzTable)
            For K = 0 To UBound(PzTable, 2)
                PzTable(I, K) = Mid(StrSave, K * 2 + 1, 1)
            Next K

            A = Microsoft.VisualBasic.Left(PzString, 1)
            PzString = Microsoft.VisualBasic.Right(PzString, Len(PzString) - 2)
            PzString = PzString & "," & A
            StrSave = PzString
        Next I
        EdTable(0) = 0
        EdTable(1) = 9
        EdTable(2) = 8
        EdTable(3) = 7
        EdTable(4) = 6
        EdTable(5) = 5
        EdTable(6) = 4
        EdTable(7) = 3
        EdTable(8) = 2
        EdTable(9) = 1
        B = 0
        For I = 1 To Len(zahl)
            K = Val(Mid(zahl, I, 1))
            B = PzTable(K, B)
        Next I
        Pruefziffer = Str(EdTable(B))

    End Function
    Public Sub insert_dokument()
        ' Any exception in the sequence below goes to the handler at the end, which ends this
        ' record. Rows already inserted for it are not removed here.
        Try
            Dim oDokument As New edokadb.clsDokument
            Dim oDokumenttyp As New edokadb.clsDokumenttyp
            oDokumenttyp.cpMainConnectionProvider = conn
            oDokumenttyp.iDokumenttypnr = dokumenttypnr
            Dim dwi As edokadb.clsDokumentcoldindexwert ''indexwert erstellen
            Dim sNrPar As String
            Dim bkPar As String
            Dim tag As String
            Dim monat As String
            oDokumenttyp.SelectOne()
            ' For a native-only document type, the type from the EDokTyp setting replaces it and
            ' is reloaded. All type defaults below come from that replacement. The dokumenttypnr
            ' field keeps the original number, which appears only in the log line.
            If oDokumenttyp.bNurnative = True Then
                oDokumenttyp.iDokumenttypnr = My.Settings.EDokTyp
                oDokumenttyp.SelectOne()
                Write_Log("Dokumenttypnr von '" & dokumenttypnr.ToString & "' auf '" & My.Settings.EDokTyp & "' gewechselt")
            End If
            oDokument.cpMainConnectionProvider = conn

            oDokument.sDokumentid = dokumentid
            oDokument.bAktiv = 1
            oDokument.bAmsdokument = 0
            oDokument.bAuserstuebernahme = 0
            oDokument.bAusgangsarchiviert = 0
            oDokument.iStatus_edoka_batch_ausgang = Nothing
            oDokument.daTermin = "01.01.1900"
            oDokument.bBereit_zur_archivierung = 1
            oDokument.bEingangsarchiviert = 0
            oDokument.bGesperrt = 0
            oDokument.bUnvollstaendig = 0
            oDokument.iBck = 1
            oDokument.iColdstatus = 0
            oDokument.iVerantwortlich = ersteller
            oDokument.bVertraulich = 0
            oDokument.sZustelladresse = ""
            oDokument.sAnredezustelladresse = ""
            oDokument.iZustaendiger = ersteller
            oDokument.iPostzustellung = 0
            oDokument.bZustaendig_kube = 0
            oDokument.iMa_ausgangsarchivierung = 0
            oDokument.iMa_eingangsarchivierung = 0
            oDokument.sBemerkung = ""
            oDokument.sColddokumentid = ""
            oDokument.iDokdurchkubeweitergegeben = 0
            oDokument.sBedRDokumentid = ""
            oDokument.bBldossier = 0
            ''Dokumenttyp-defaultwerte übernehmen
            oDokument.iDokumenttypnr = oDokumenttyp.iDokumenttypnr
            oDokument.bZu_retournieren = oDokumenttyp.bZu_retournieren
            oDokument.iAufbewahrung_elektronisch = oDokumenttyp.iAufbewahrungsfrist_elektronisch
            oDokument.iAufbewahrung_phaysisch = oDokumenttyp.iAufbewahrungsfrist_physisch
            oDokument.iBearbeitung_nach_abschluss = oDokumenttyp.iTage_mutation
            oDokument.iBearbeitungszeit_in_minuten = oDokumenttyp.iDbearbeitungszeit
            oDokument.iMonierung_in_tagen = oDokumenttyp.iAnzahl_tage
            '-------------------------------
            oDokument.sBezeichnung = oDokumenttyp.sBezeichnung.ToString & " / " & subject
            oDokument.iNrpar00 = Partnernr
            oDokument.daArchivierungsdatum = Now
            oDokument.iErsteller = ersteller
            oDokument.iMutierer = oDokument.iErsteller
            oDokument.iMitarbeiternr = oDokument.iErsteller
            oDokument.daMutiertam = Now
            oDokument.daErstelltam = Now
            oDokument.iMutierertieam = 0
            oDokument.iErstellerteam = 0
            oDokument.daErstellungsdatum = oDokument.daArchivierungsdatum
            ' The stored name is derived from the final id, so it reflects any replacement key.
            oDokument.sDokumentname = "Korr" & dokumentid & ".pdf"
            oDokument.iAnzeigeStatus = 0
            oDokument.sColdfolder = "WELVITIX EDOKA-Partner"
            oDokument.sColdschema = ""

            conn.OpenConnection()
            oDokument.Insert()
            Write_Log("Dokument erstellt")
            conn.CloseConnection(True)
            dwi = New edokadb.clsDokumentcoldindexwert
            dwi.cpMainConnectionProvider = conn
            dwi.iIndextyp = 1
            dwi.iMandantnr = 1
            dwi.sDokumentid = dokumentid
            sNrPar = Partnernr
            ' Pads the customer number with zeros to 9 characters, so 4711 becomes "000004711".
            ' Numbers that already have 9 or more digits are unchanged.
            While Len(sNrPar) < 9
                sNrPar = "0" & sNrPar
            End While
            dwi.sNRPAR00 = sNrPar 'customer_number als parnr
            Dim oPar As New edokadb.clsPartner
            oPar.cpMainConnectionProvider = conn
            oPar.iNRPAR00 = Partnernr
            oPar.SelectOne()
            bkPar = oPar.sBKPAR00.ToString
            ' Names longer than 35 characters are cut to their first 35.
            If Len(bkPar) > 35 Then
                bkPar = bkPar.Substring(0, 35)
            End If
            dwi.sBKPAR00 = bkPar
            dwi.sNAVVG00 = ""
            dwi.sBEBEZ00 = "Korrespondenz"
            ' Day and month, each padded to two digits. Day 5 of month 3 gives "05.03." followed by
            ' the year.
            tag = Trim(Day(erstellt_am))
            While Len(tag) < 2
                tag = "0" & tag
            End While
            monat = Trim(Month(erstellt_am))
            While Len(monat) < 2
                monat = "0" & monat
            End While
            ' bkPar is reused here. After the partner name has gone into sBKPAR00, it holds the
            ' year, then the complete day.month.year text.
            bkPar = Trim(Str(Year(erstellt_am)))  ''verwende bkpar als jahr
            bkPar = tag & "." & monat & "." & bkPar 'sentdatum als dms01
            dwi.sDMSTA01 = bkPar
            dwi.sBEDAT00 = "" 'Telebetragsdatum
            dwi.sBESTA00 = "Aktuell"
            dwi.sBEORT00 = ""
            dwi.sNRDOC00 = ""
            dwi.sNRSTA00 = ""
            dwi.sBEGSF00 = ""
            dwi.sBEUSR00 = ersteller.ToString
            dwi.bAktiv = True
            dwi.daErstellt_am = Now
            dwi.daMutiert_am = Now
            dwi.iMutierer = ersteller
            conn.OpenConnection()
            dwi.Insert()
            Write_Log("Dokumentcoldindexwewrt erstellt")
            conn.CloseConnection(True)
            ' Creates the document's four status rows (-1, 3, 4, -2) in order 0 to 3. Get_Statusnr
            ' looks rows up by these numbers, so these inserts must come before the status-history
            ' steps.
            insert_status(-1, "In Bearbeitung", 0)
            insert_status(3, "Bereit für Ausgangsarchivierung", 1)
            insert_status(4, "Ausgangsarchiviert und abgeschlossen", 2)
            insert_status(-2, "Abgeschlossen", 3)
            Write_Log("Statussequenz erstellt")
            ' The same history object is inserted twice, for status -1 and then status 3. Each
            ' insert takes a new key from get_dbkey("statushistory").
            Dim oSh As New edokadb.clsStatushistory
            Dim nr As Integer
            oSh.cpMainConnectionProvider = conn
            ' Returns the first column of the matching status row. It throws if none is found.
            nr = Get_Statusnr(-1)
            oSh.cpMainConnectionProvider = conn
            oSh.iStatus = nr
            oSh.iMandantnr = 1
            oSh.bAktiv = 1
            oSh.daErstellt_am = Now
            oSh.daMutiert_am = Now
            oSh.iMutierer = ersteller
            oSh.sDokumentid = dokumentid
            oSh.iVerantwortlich = ersteller
            conn.OpenConnection()
            Dim oKeyNext As New edokadb.clsMyKey_Tabelle
            oKeyNext.cpMainConnectionProvider = conn
            oSh.iStatushistorynr = oKeyNext.get_dbkey("statushistory")
            conn.OpenConnection()
            oSh.Insert()
            conn.CloseConnection(True)

            ' The key of the status-3 row becomes the document's iStatusnr, which the Update below
            ' writes to the document row inserted earlier.
            nr = Get_Statusnr(3)
            oSh.cpMainConnectionProvider = conn
            oSh.iStatus = nr
            oSh.iMandantnr = 1
            oSh.bAktiv = 1
            oSh.daErstellt_am = Now
            oSh.daMutiert_am = Now
            oSh.iMutierer = ersteller
            oSh.sDokumentid = dokumentid
            oSh.iVerantwortlich = ersteller
            conn.OpenConnection()

            oKeyNext.cpMainConnectionProvider = conn
            oSh.iStatushistorynr = oKeyNext.get_dbkey("statushistory")
            conn.OpenConnection()
            oSh.Insert()
            conn.CloseConnection(True)
            oDokument.iStatusnr = nr
            conn.OpenConnection()
            oDokument.Update()
            Write_Log("Status history erstellt")
            conn.CloseConnection(True)
            ' Every record receives the same file from My.Settings.Filename. Save_To_DB reports
            ' failure only through its False return, which ends this record.
            If Not Save_To_DB(dokumentid, My.Settings.Filename, False) Then Throw New Exception("Dokument " & dokumentid & " nicht gespeichert: " & My.Settings.Filename)
            Write_Log("Dokument in Datenbank gespeichert")
            ''insert Notiz
            Dim oMA As New edokadb.clsMitarbeiter
            oMA.cpMainConnectionProvider = conn
            oMA.iMitarbeiternr = user
            oMA.SelectOne()
            Dim ma As String
            ma = oMA.sTgnummer.ToString & " / " & oMA.sName.ToString & " " & oMA.sVorname.ToString
            Insert_Notiz(dokumentid, "Problemdokument Outlook-Addin", "Dokument ursprünglich erstellt am " & erstellt_am.ToString("dd.MM.yyyy") & " von " & ma)
            conn.CloseConnection(True)
            Write_Log("Notiz eingefügt")
            Write_Log("-------------------------------------------------------------")
            Write_Log("")
        Catch ex As Exception
            ' Shows the error and returns, so Main goes on with the next row. The message box
            ' waits for someone to dismiss it.
            MsgBox(ex.Message)
        End Try

    End Sub
    ''' <summary>
    ''' Inserts a note for the given document with aktiv, mutierer, mandantnr and ersteller fixed at
    ''' 1. A null argument is stored as an empty string. Errors are shown in a message box and
    ''' swallowed, so insert_dokument still logs the note as inserted.
    ''' </summary>
    Private Function Insert_Notiz(Dokumentid As String, Betreff As String, Notiz As String)
        Dim Abfrage As New SqlClient.SqlCommand
        Dim Abfragetext As String = "insert notizen (dokumentid, betreff , notiz , erstellt_am, mutiert_am, aktiv, mutierer, mandantnr, ersteller) "
        Abfragetext += " values(@dokumentid,@betreff,@notiz,@erstellt_am,@mutiert_am,1,1,1,1)"

        Abfrage.CommandText = Abfragetext
        Abfrage.CommandType = CommandType.Text
        Abfrage.Parameters.AddWithValue("@dokumentid", If(Dokumentid, ""))
        Abfrage.Parameters.AddWithValue("@betreff", If(Betreff, ""))
        Abfrage.Parameters.AddWithValue("@notiz", If(Notiz, ""))
        Abfrage.Parameters.AddWithValue("@erstellt_am", Now)
        Abfrage.Parameters.AddWithValue("@mutiert_am", Now)
        Abfrage.Connection = conn.scoDBConnection

        conn.OpenConnection()
        Try
            Abfrage.ExecuteNonQuery()
        Catch ex As Exception
            MsgBox(ex.Message)
        Finally
            conn.CloseConnection(True)
            Abfrage.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Inserts one status row for the current dokumentid. The status number and order are integers
    ''' written into the SQL text, and the other values are passed as parameters. Errors are
    ''' rethrown, so insert_dokument's handler ends the record.
    ''' </summary>
    Private Function insert_status(statusnr As Integer, bezeichnung As String, reihenfolge As Integer)
        Dim Abfrage As New SqlClient.SqlCommand
        Dim Abfragetext As String = "Insert dokument_status (dokumenitid,status_bezeichnungnr,bezeichnung,reihenfolge,folgestatus_durch_anderen_verantwortlichen,dokument_bearbeitung_moeglich,erledigung_ab,dokument_ausgangsarchivierung,dokument_Bearbeitung_abgeschlossen,aktiv,erstellt_am,mutierer) "
        Abfragetext &= " values ("
        Abfragetext += "@dokumentid," & statusnr.ToString & ",@bezeichnung," & reihenfolge.ToString & ",0,0,-1,0,0,1,@erstellt_am," & ersteller.ToString & ")"
        Abfrage.CommandText = Abfragetext
        Abfrage.CommandType = CommandType.Text
        Abfrage.Parameters.AddWithValue("@dokumentid", If(dokumentid, ""))
        Abfrage.Parameters.AddWithValue("@bezeichnung", If(bezeichnung, ""))
        Abfrage.Parameters.AddWithValue("@erstellt_am", Now)
        Abfrage.Connection = conn.scoDBConnection
        conn.OpenConnection()
        Try
            Abfrage.ExecuteNonQuery()
        Catch ex As Exception
            Throw
        Finally
            conn.CloseConnection(True)
            Abfrage.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Fill opens and closes the connection itself when it is closed. Errors, and no matching
    ''' row, go to the caller.
    ''' </summary>
    Public Function Get_Statusnr(nr As Integer) As Integer
        Dim Abfrage As New SqlClient.SqlCommand
        Dim ds_Status As New DataTable
        Dim sda_Status As New SqlClient.SqlDataAdapter(Abfrage)
        Abfrage.Connection = conn.scoDBConnection
        ' The filter uses the module field dokumentid, so the call finds only rows inserted for
        ' the record that is currently being processed. Without an ORDER BY, any one matching row
        ' may be returned.
        Abfrage.CommandText = "select top 1 * from dokument_status where dokumenitid=@dokumentid and status_bezeichnungnr=" & nr.ToString
        Abfrage.CommandType = CommandType.Text
        Abfrage.Parameters.AddWithValue("@dokumentid", If(dokumentid, ""))
        Dim statusnr As Integer
        Try
            sda_Status.Fill(ds_Status)
            statusnr = CInt(ds_Status.Rows(0).Item(0))

        Catch e As Exception
            Throw
        Finally
            Abfrage.Dispose()
            sda_Status.Dispose()
            ds_Status.Dispose()
        End Try

        Return statusnr
    End Function
    ''' <summary>
    ''' Stores the whole file as bytes in column 1 of the doks row whose column 0 is the document
    ''' id. It inserts the row when none exists and otherwise overwrites the bytes.
    ''' SqlCommandBuilder derives the INSERT and UPDATE commands from the select. A missing or
    ''' unreadable file, or any database error, makes it return False instead of throwing.
    ''' </summary>
    Public Function Save_To_DB(ByVal sDokumentID As String, ByVal sDokumentName As String, ByVal barcodekleberdokument As Boolean) As Boolean
        Dim sSql As String = "Select * from doks where dokumentid=@dokumentid"
        Try
            Dim Connection As New SqlClient.SqlConnection
            Dim Adapter As New SqlClient.SqlDataAdapter(sSql, Connection)
            Adapter.SelectCommand.Parameters.AddWithValue("@dokumentid", If(sDokumentID, ""))
            Dim CmdBuilder As New SqlClient.SqlCommandBuilder(Adapter)
            Dim oDataSet As New DataSet           ' erzeugt einen neuen DataSet

            Dim DatStream As System.IO.FileStream
            DatStream = New System.IO.FileStream(sDokumentName, FileMode.Open, FileAccess.Read)
            ' An empty file gives a zero-length array, because CInt(0) - 1 is -1. A file larger
            ' than Integer.MaxValue bytes makes CInt overflow, and the outer handler returns
            ' False.
            Dim document(CInt(DatStream.Length) - 1) As Byte
            Try
                DatStream.Read(document, 0, DatStream.Length)
                DatStream.Close()

                ' The connection string is set only after the file has been read. Fill opens and
                ' closes this separate connection itself.
                Connection.ConnectionString = My.Settings.Connection
                Adapter.Fill(oDataSet, "docs")
                ' row(0) and row(1) are positions in the doks column order returned by SELECT *,
                ' not names.
                If oDataSet.Tables(0).Rows.Count = 0 Then
                    Dim row As DataRow = oDataSet.Tables(0).NewRow
                    row(0) = sDokumentID
                    row(1) = document
                    oDataSet.Tables(0).Rows.Add(row)
                    Adapter.Update(oDataSet, "docs")
                Else
                    Dim row As DataRow = oDataSet.Tables(0).Rows(0)
                    row(1) = document
                    Adapter.Update(oDataSet, "docs")
                End If

            Catch ex As Exception
                Return False
            End Try


            DatStream = Nothing
            CmdBuilder = Nothing
            oDataSet = Nothing
            Adapter = Nothing
            Connection.Close()
            Connection = Nothing

            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
End Module
