Imports System.Data.SqlClient
Imports System.IO
Imports Xunit
Imports KorrFehlendeEmail

' Starts the SQL Server stand-in on a free port with a new database from the schema and the example data.
Public Class Server
    Implements IDisposable
    Public Shared Wurzel As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../.."))
    Public Verbindung As String
    Private p As Process

    Sub New()
        Dim l As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        l.Start()
        Dim port As Integer = CType(l.LocalEndpoint, Net.IPEndPoint).Port
        l.Stop()
        Dim db As String = Path.GetTempFileName
        File.Delete(db)
        p = Process.Start("mono", String.Join(" ", Path.Combine(Wurzel, "stubs/SqlServer/bin/Debug/net48/SqlServer.exe"), port, db, Path.Combine(Wurzel, "src/edokadb/edoka.sql"), Path.Combine(Wurzel, "stubs/example/daten.sql")))
        Verbindung = "Data Source=127.0.0.1," & port & ";Initial Catalog=edoka;User ID=sa;Password=x"
        For i As Integer = 1 To 100
            Try
                Using c As New Net.Sockets.TcpClient("127.0.0.1", port)
                End Using
                Exit For
            Catch
                Threading.Thread.Sleep(100)
            End Try
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        p.Kill()
    End Sub
End Class

''' <summary>
''' IClassFixture shares one Server, and so one database, between all tests of this class, so rows
''' and key counters left by one test are seen by the next.
''' </summary>
Public Class Module1Tests
    Implements IClassFixture(Of Server)
    Private s As Server
    ''' <summary>
    ''' The shared default settings object is what Module1 reads, so indexer writes here steer the
    ''' program under test.
    ''' </summary>
    Private Einstellungen As Global.KorrFehlendeEmail.My.MySettings = Global.KorrFehlendeEmail.My.MySettings.Default
    Private log As String = Path.GetTempFileName
    Private pdf As String = Path.Combine(Server.Wurzel, "stubs/example/Korrespondenz.pdf")

    ''' <summary>
    ''' xUnit builds a new instance for every test, so these settings, Filename among them, are
    ''' reset before each one.
    ''' </summary>
    Sub New(s As Server)
        Me.s = s
        Einstellungen("Connection") = s.Verbindung
        Einstellungen("Logfile") = log
        Einstellungen("Filename") = pdf
        conn.sConnectionString = s.Verbindung
    End Sub

    ' Rows "Dokument_id;customer_number;Dokumenttypnr", created by employee 1 on 05.03.2024.
    Private Function Importieren(ParamArray zeilen() As String) As Boolean
        ' Each row becomes one Dokument element, with subject, creator and creation date the same
        ' for all.
        Dim xml = <Korrespondenz><%= From z In zeilen Let f = z.Split(";"c) Select <Dokument><Dokument_id><%= f(0) %></Dokument_id><customer_number><%= f(1) %></customer_number>
                                                                                     <subject>Test</subject><erstellt_von>1</erstellt_von><erstellt_am>2024-03-05</erstellt_am><Dokumenttypnr><%= f(2) %></Dokumenttypnr></Dokument> %></Korrespondenz>
        Dim datei As String = Path.GetTempFileName
        xml.Save(datei)
        Einstellungen("InputDaten") = datei
        ' False means no message box appeared, which the tests take as an import without errors.
        Return MitMeldung(AddressOf Module1.Main)
    End Function

    Private Function Wert(sql As String, ParamArray werte() As Object) As Object
        Using c As New SqlConnection(s.Verbindung)
            Dim cmd As New SqlCommand(sql, c)
            For i As Integer = 0 To werte.Length - 1
                cmd.Parameters.AddWithValue("@" & i, werte(i))
            Next
            c.Open()
            Return cmd.ExecuteScalar
        End Using
    End Function

    ' Runs f and presses Return on the program's message box; True when one came.
    Private Function MitMeldung(f As Action) As Boolean
        ' xdotool is started before f because the program blocks on its message box. With --sync
        ' it waits for a visible window named KorrFehlendeEmail and sends Return. If it has not
        ' finished within 3 s after f returns, no box came.
        Dim x As Process = Process.Start("xdotool", "search --sync --onlyvisible --name KorrFehlendeEmail key --window %1 Return")
        f()
        If x.WaitForExit(3000) Then Return True
        x.Kill()
        Return False
    End Function

    <Fact>
    Public Sub Import_legt_Dokumente_an()
        File.WriteAllText(log, "vorher" & vbCrLf)
        Assert.False(Importieren("IMP1;12345;2", "IMP2;678;2"))
        For Each id As String In {"IMP1", "IMP2"}
            Assert.Equal(20, Wert("select aufbewahrung_elektronisch from dokument where dokumentid=@0", id))
            Assert.Equal("05.03.2024", Wert("select dmsta01 from dokumentcoldindexwert where dokumentid=@0", id))
            ' Each document is expected to get four dokument_status rows and two statushistory
            ' rows; "dokumenitid" is the column name as the schema has it.
            Assert.Equal("4", Wert("select count(*) from dokument_status where dokumenitid=@0", id).ToString)
            Assert.Equal("2", Wert("select count(*) from statushistory where dokumentid=@0", id).ToString)
            ' The document's statusnr must point at its status row with status_bezeichnungnr 3.
            Assert.Equal(Wert("select statusnr from dokument_status where dokumenitid=@0 and status_bezeichnungnr=3", id), Wert("select statusnr from dokument where dokumentid=@0", id))
            Assert.Equal(File.ReadAllBytes(pdf), Wert("select dokument from doks where dokumentid=@0", id))
            Assert.EndsWith("von TG001 / Muster Hans", Wert("select notiz from notizen where dokumentid=@0", id))
        Next
        ' The customer number is padded to nine digits: "12345" gives "000012345".
        Assert.Equal("000012345", Wert("select nrpar00 from dokumentcoldindexwert where dokumentid='IMP1'"))
        ' the partner name cut at 35 characters
        Assert.Equal("Baugenossenschaft Sonnenhalde und U", Wert("select bkpar00 from dokumentcoldindexwert where dokumentid='IMP2'"))
        Dim text As String = File.ReadAllText(log)
        Assert.StartsWith("vorher", text)
        Assert.Contains("Dokumentid: IMP2", text)
    End Sub

    <Fact>
    Public Sub Vergebene_Id_bekommt_neuen_Schluessel()
        ' The expected key is "000", the year and the next counter value as eight digits. With
        ' year 2026 and keyvalue 41 it is "000202600000042". The check digit follows after its
        ' leading space is trimmed.
        Dim zahl As String = "000" & Year(Now) & Format(Wert("select keyvalue from key_tabelle where tabelle='dokument'") + 1, "00000000")
        ' The given id is expected to be replaced by that drawn key, under the prefix OFFEDK.
        Assert.False(Importieren("KORR0000;12345;2"))
        Assert.Equal("Brief / Test", Wert("select bezeichnung from dokument where dokumentid=@0", "OFFEDK" & zahl & Trim(Module1.Pruefziffer(zahl))))
    End Sub

    <Fact>
    Public Sub Nur_nativer_Typ_wird_EDokTyp()
        ' Type 3 is expected to be stored as type 1 with the retention that goes with it.
        Assert.False(Importieren("NAT1;12345;3"))
        Assert.Equal(1, Wert("select dokumenttypnr from dokument where dokumentid='NAT1'"))
        Assert.Equal(10, Wert("select aufbewahrung_elektronisch from dokument where dokumentid='NAT1'"))
    End Sub

    <Fact>
    Public Sub Fehler_zeigt_Meldung_und_naechste_Zeile_laeuft()
        ' Takes in advance the statushistory number the next key draw will produce, so ERR1's
        ' history insert is expected to fail while ERR2 draws the number after it.
        Wert("insert into statushistory (statushistorynr) values (@0)", Wert("select keyvalue from key_tabelle where tabelle='statushistory'") + 1)
        ' True because the error for ERR1 shows a message box. ERR2 must still be imported.
        Assert.True(Importieren("ERR1;12345;2", "ERR2;12345;2"))
        Assert.Null(Wert("select notiz from notizen where dokumentid='ERR1'"))
        Assert.NotNull(Wert("select notiz from notizen where dokumentid='ERR2'"))
        ' a file that can't be stored
        Einstellungen("Filename") = "fehlt.pdf"
        ' A file that cannot be read must also end in a message box.
        Assert.True(Importieren("ERR3;12345;2"))
    End Sub

    <Theory>
    <InlineData("1", " 1")>
    <InlineData("000202600000001", " 2")>
    <InlineData("", " 0")>
    Public Sub Pruefziffer(zahl As String, ziffer As String)
        Assert.Equal(ziffer, Module1.Pruefziffer(zahl))
    End Sub

    <Fact>
    Public Sub Save_To_DB_speichert_und_ueberschreibt()
        Assert.True(Module1.Save_To_DB("SAVE1", pdf, False))
        Dim sql As String = Path.Combine(Server.Wurzel, "src/edokadb/edoka.sql")
        ' A second save under the same id replaces the stored bytes instead of adding a row.
        Assert.True(Module1.Save_To_DB("SAVE1", sql, False))
        Assert.Equal(File.ReadAllBytes(sql), Wert("select dokument from doks where dokumentid='SAVE1'"))
        ' A file that does not exist makes Save_To_DB return False.
        Assert.False(Module1.Save_To_DB("SAVE2", "fehlt.pdf", False))
    End Sub

    <Fact>
    Public Sub Get_Statusnr_ohne_Treffer_wirft()
        ' Status 99 is expected to have no row, and the lookup must then throw.
        Assert.ThrowsAny(Of Exception)(Function() Module1.Get_Statusnr(99))
    End Sub
End Class
