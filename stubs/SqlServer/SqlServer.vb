' Stand-in for SQL Server: answers the part of TDS 7.4 that Mono's System.Data.SqlClient uses for
' KorrFehlendeEmail and runs every statement on a SQLite database through Mono.Data.Sqlite.
' mono SqlServer.exe PORT DATABASEFILE [SQLFILE ...]: a new database file gets the SQL files run on it.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Module Server
    Friend db As SqliteConnection

    Sub Main(args() As String)
        Dim neu As Boolean = Not File.Exists(args(1))
        db = New SqliteConnection("Data Source=" & args(1))
        db.Open()
        If neu Then
            For Each f As String In args.Skip(2)
                Using cmd As New SqliteCommand(Umschreiben(File.ReadAllText(f)), db)
                    cmd.ExecuteNonQuery()
                End Using
            Next
        End If
        Dim l As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        l.Start()
        Console.WriteLine("SQL Server stand-in on 127.0.0.1," & args(0))
        Do
            Dim t As New Threading.Thread(AddressOf New Sitzung(l.AcceptTcpClient.GetStream).Laufen)
            t.IsBackground = True
            t.Start()
        Loop
    End Sub

    ' What SQLite does not take: insert without into, select top N, int identity.
    Function Umschreiben(sql As String) As String
        sql = Regex.Replace(sql, "\bint identity\b", "integer", RegexOptions.IgnoreCase)
        sql = Regex.Replace(sql, "^(\s*insert\s+)(?!into\b)", "$1into ", RegexOptions.IgnoreCase)
        Return Regex.Replace(sql, "^(\s*select\s+)top\s+(\d+)\s+(.*)$", "$1$3 limit $2", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
    End Function
End Module

Class Sitzung
    Private Shared U As Encoding = Encoding.Unicode
    Private s As Stream
    Private aus As New MemoryStream
    Private w As New BinaryWriter(aus)
    Private paket As Integer = 4096
    Private fmtonly, browse As Boolean

    Sub New(st As Stream)
        s = st
    End Sub

    Sub Laufen()
        Try
            Do
                Dim typ As Integer
                Dim p As Byte() = Lesen(typ)
                If p Is Nothing Then Exit Do
                Select Case typ
                    Case &H12 ' PRELOGIN: VERSION 16.0, ENCRYPTION not supported
                        w.Write(New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, 255, 16, 0, 0, 0, 0, 0, 2})
                    Case &H10 ' LOGIN7: any login; database, packet size, collation, LOGINACK
                        paket = BitConverter.ToInt32(p, 8)
                        Token(&HE3, {1}, Bv(U.GetString(p, BitConverter.ToUInt16(p, 68), BitConverter.ToUInt16(p, 70) * 2)), Bv("master"))
                        Token(&HE3, {4}, Bv(paket.ToString), Bv("4096"))
                        Token(&HE3, {7, 5, 9, 4, &HD0, 0, &H34, 0})
                        Token(&HAD, {1, &H74, 0, 0, 4}, Bv("SqlServer"), {16, 0, 0, 0})
                        Done(&HFD, 0, 0, 0)
                    Case 1 ' SQL batch after ALL_HEADERS
                        Dim h As Integer = BitConverter.ToInt32(p, 0)
                        Ausfuehren(U.GetString(p, h, p.Length - h), New List(Of SqliteParameter), &HFD)
                    Case 3
                        Rpc(p)
                    Case 6 ' attention
                        Done(&HFD, &H20, 0, 0)
                End Select
                Senden()
            Loop
        Catch ex As IOException
        End Try
        s.Close()
    End Sub

    Private Function Lesen(ByRef typ As Integer) As Byte()
        Dim ms As New MemoryStream, h(7) As Byte
        Do
            If Not Voll(h) Then Return Nothing
            typ = h(0)
            Dim b(h(2) * 256 + h(3) - 9) As Byte
            If Not Voll(b) Then Return Nothing
            ms.Write(b, 0, b.Length)
        Loop Until (h(1) And 1) = 1
        Return ms.ToArray
    End Function

    Private Function Voll(b As Byte()) As Boolean
        Dim i As Integer = 0
        While i < b.Length
            Dim n As Integer = s.Read(b, i, b.Length - i)
            If n = 0 Then Return False
            i += n
        End While
        Return True
    End Function

    ' Packets of type 4 no larger than the agreed size, the last one flagged end of message.
    Private Sub Senden()
        Dim d As Byte() = aus.ToArray, i As Integer = 0
        aus.SetLength(0)
        Do
            Dim n As Integer = Math.Min(paket - 8, d.Length - i)
            s.Write(New Byte() {4, If(i + n = d.Length, 1, 0), (n + 8) >> 8, (n + 8) And 255, 0, 0, 1, 0}, 0, 8)
            s.Write(d, i, n)
            i += n
        Loop While i < d.Length
    End Sub

    Private Sub Token(typ As Byte, ParamArray teile As Byte()())
        Dim b As Byte() = teile.SelectMany(Function(t) t).ToArray
        w.Write(typ)
        w.Write(CUShort(b.Length))
        w.Write(b)
    End Sub

    Private Function Bv(t As String) As Byte()
        Return New Byte() {t.Length}.Concat(U.GetBytes(t)).ToArray
    End Function

    Private Sub Done(tok As Byte, status As Short, cmd As Short, n As Long)
        w.Write(tok)
        w.Write(status)
        w.Write(cmd)
        w.Write(n)
    End Sub

    ' sp_executesql: @stmt, @params, then the parameters, bound by name.
    Private Sub Rpc(p As Byte())
        ' The procedure name or ID is skipped, so any RPC is run as sp_executesql, whereas SQL
        ' Server runs the procedure named.
        Dim i As Integer = BitConverter.ToInt32(p, 0) + 6
        Dim par As New List(Of SqliteParameter), sql As String = Nothing, k As Integer = 0
        While i < p.Length
            Dim name As String = U.GetString(p, i + 1, p(i) * 2)
            i += p(i) * 2 + 2
            Dim typ As Byte = p(i), v As Object = DBNull.Value, n As Integer
            If typ = &HE7 OrElse typ = &HA5 Then ' NVARCHAR, BIGVARBINARY
                Dim plp As Boolean = BitConverter.ToUInt16(p, i + 1) = &HFFFF
                i += If(typ = &HE7, 8, 3)
                If plp Then
                    i += 8
                    If BitConverter.ToInt64(p, i - 8) <> -1 Then
                        Dim ms As New MemoryStream
                        Do
                            n = BitConverter.ToInt32(p, i)
                            ms.Write(p, i + 4, n)
                            i += 4 + n
                        Loop While n > 0
                        v = ms.ToArray
                    End If
                Else
                    n = BitConverter.ToUInt16(p, i)
                    i += 2
                    If n <> &HFFFF Then v = p.Skip(i).Take(n).ToArray : i += n
                End If
                If typ = &HE7 AndAlso v IsNot DBNull.Value Then v = U.GetString(v)
            Else ' INTN, BITN, DATETIMN
                n = p(i + 2)
                i += 3
                If n > 0 Then
                    Select Case typ
                        Case &H26 : v = If(n = 8, BitConverter.ToInt64(p, i), BitConverter.ToInt32(p, i))
                        Case &H68 : v = p(i) <> 0
                        Case &H6F : v = #1/1/1900#.AddDays(BitConverter.ToInt32(p, i)).AddMilliseconds(BitConverter.ToInt32(p, i + 4) / 0.3)
                    End Select
                End If
                i += n
            End If
            ' The second parameter, the declaration list, is never read or checked against the
            ' values, where SQL Server would reject parameters it does not declare.
            If k = 0 Then sql = v Else If k > 1 Then par.Add(New SqliteParameter(name, v))
            k += 1
        End While
        ' SETs inside sp_executesql end with it
        Dim f As Boolean = fmtonly, b As Boolean = browse
        Ausfuehren(sql, par, &HFF)
        fmtonly = f
        browse = b
        w.Write(CByte(&H79))
        w.Write(0)
        Done(&HFE, 0, 0, 0)
    End Sub

    Private Sub Ausfuehren(sql As String, par As List(Of SqliteParameter), tok As Byte)
        Dim mehr As Short = If(tok = &HFF, 1, 0)
        ' Leading SETs: FMTONLY and NO_BROWSETABLE are kept, any other does nothing.
        Dim m As Match = Regex.Match(sql, "^(\s*SET\s+(\w+)\s+(ON|OFF)\s*;?)*", RegexOptions.IgnoreCase)
        For j As Integer = 0 To m.Groups(2).Captures.Count - 1
            Dim an As Boolean = m.Groups(3).Captures(j).Value.ToUpper = "ON"
            Select Case m.Groups(2).Captures(j).Value.ToUpper
                Case "FMTONLY" : fmtonly = an
                Case "NO_BROWSETABLE" : browse = an
            End Select
        Next
        sql = sql.Substring(m.Length)
        If sql.Trim = "" Then
            Done(tok, mehr, 0, 0)
            Return
        End If
        SyncLock db
            Try
                Using cmd As New SqliteCommand(Umschreiben(sql), db)
                    cmd.Parameters.AddRange(par.ToArray)
                    Using rd As SqliteDataReader = cmd.ExecuteReader
                        If rd.FieldCount = 0 Then
                            Done(tok, &H10 Or mehr, 0, rd.RecordsAffected)
                        Else
                            Dim typen As String = String.Concat(Enumerable.Range(0, rd.FieldCount).Select(Function(c) Typ(rd.GetDataTypeName(c))))
                            Spalten(rd, typen)
                            Dim n As Integer = 0
                            While Not fmtonly AndAlso rd.Read
                                Zeile(rd, typen)
                                n += 1
                            End While
                            Done(tok, &H10 Or mehr, &HC1, n)
                        End If
                    End Using
                End Using
            Catch ex As Exception
                Dim t As String = ex.Message
                ' Every failure goes out as message 50000, state 1, severity 16, with SQLite's own
                ' text, where SQL Server gives its own error number and message.
                Token(&HAA, BitConverter.GetBytes(50000), {1, 16}, BitConverter.GetBytes(CShort(t.Length)), U.GetBytes(t), Bv("SqlServer"), {0}, BitConverter.GetBytes(1))
                Done(tok, 2 Or mehr, 0, 0)
            End Try
        End SyncLock
    End Sub

    ' i int, b bit, d datetime, x image (as varbinary(max)), s nvarchar(4000) for the rest
    Private Shared Function Typ(name As String) As Char
        Select Case name.ToLower
            Case "bit" : Return "b"c
            Case "datetime" : Return "d"c
            Case "image" : Return "x"c
        End Select
        ' A type name not listed comes out as nvarchar(4000), for example a decimal or float
        ' column, where SQL Server describes each column by its declared type.
        Return If(name.ToLower.StartsWith("int"), "i"c, "s"c)
    End Function

    Private Sub Spalten(rd As SqliteDataReader, typen As String)
        w.Write(CByte(&H81))
        w.Write(CShort(rd.FieldCount))
        For c As Integer = 0 To rd.FieldCount - 1
            w.Write(0)
            w.Write(CShort(9)) ' nullable, updatable
            Select Case typen(c)
                Case "i"c : w.Write(New Byte() {&H26, 4})
                Case "b"c : w.Write(New Byte() {&H68, 1})
                Case "d"c : w.Write(New Byte() {&H6F, 8})
                Case "x"c : w.Write(New Byte() {&HA5, 255, 255})
                Case Else : w.Write(New Byte() {&HE7, &H40, &H1F, 9, 4, &HD0, 0, &H34})
            End Select
            w.Write(Bv(rd.GetName(c)))
        Next
        If browse Then ' TABNAME and COLINFO with the key flag
            Dim st As DataTable = rd.GetSchemaTable
            ' TABNAME names only the first column's base table, where SQL Server lists every table
            ' a browse-mode result draws on.
            Dim t As String = st.Rows(0)("BaseTableName")
            Token(&HA4, {1}, BitConverter.GetBytes(CShort(t.Length)), U.GetBytes(t))
            Token(&HA5, Enumerable.Range(0, rd.FieldCount).SelectMany(Function(c) New Byte() {c + 1, 1, If(st.Rows(c)("IsKey"), 8, 0)}).ToArray)
        End If
    End Sub

    Private Sub Zeile(rd As SqliteDataReader, typen As String)
        w.Write(CByte(&HD1))
        For c As Integer = 0 To rd.FieldCount - 1
            If rd.IsDBNull(c) Then
                Select Case typen(c)
                    Case "s"c : w.Write(CShort(-1))
                    Case "x"c : w.Write(-1L)
                    Case Else : w.Write(CByte(0))
                End Select
                Continue For
            End If
            Select Case typen(c)
                Case "i"c
                    w.Write(CByte(4))
                    w.Write(Convert.ToInt32(rd.GetValue(c)))
                Case "b"c
                    w.Write(New Byte() {1, If(Convert.ToBoolean(rd.GetValue(c)), 1, 0)})
                Case "d"c
                    Dim d As Date = rd.GetDateTime(c)
                    w.Write(CByte(8))
                    w.Write((d.Date - #1/1/1900#).Days)
                    w.Write(CInt((d - d.Date).TotalMilliseconds * 0.3))
                Case "x"c
                    Dim b As Byte() = rd.GetValue(c)
                    w.Write(CLng(b.Length))
                    If b.Length > 0 Then w.Write(b.Length) : w.Write(b)
                    w.Write(0)
                Case Else
                    Dim b As Byte() = U.GetBytes(rd.GetValue(c).ToString)
                    w.Write(CShort(b.Length))
                    w.Write(b)
            End Select
        Next
    End Sub
End Class
