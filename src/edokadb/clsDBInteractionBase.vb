Imports System.Reflection

Namespace edokadb
''' <summary>
''' ICommonDBAccess for every data class: each SqlTypes property is the column named as the
''' property without its lower-case prefix (sDokumentid -> Dokumentid).
''' </summary>
Public MustInherit Class clsDBInteractionBase
Implements ICommonDBAccess
''' <summary>
''' Must be set before any call, because Befehl takes its connection from it. Insert, Update and
''' Delete run ExecuteNonQuery, so the connection has to be open already. Only the two selects can
''' start from a closed one.
''' </summary>
Public Property cpMainConnectionProvider As clsConnectionProvider
Private m_sTabelle As String
''' <summary>
''' The name of the key property including its prefix, such as "sDokumentid", not the column name;
''' Schluessel looks the property up by it.
''' </summary>
Private m_sSchluessel As String

Protected Sub New(sTabelle As String, sSchluessel As String)
m_sTabelle = sTabelle
m_sSchluessel = sSchluessel
End Sub

Private Shared Function Spalte(p As PropertyInfo) As String
' Only leading lower-case ASCII letters are cut, so "daErstelltam" gives "Erstelltam" and
' "iNRPAR00" gives "NRPAR00". A name made only of lower-case letters would give an empty column.
Return p.Name.TrimStart("abcdefghijklmnopqrstuvwxyz".ToCharArray)
End Function

Private Function Felder() As List(Of PropertyInfo)
' Only properties whose type implements INullable count, so cpMainConnectionProvider is never
' treated as a column. Properties are read from the runtime type, so a subclass's properties count
' too.
Return Me.GetType.GetProperties.Where(Function(p) GetType(INullable).IsAssignableFrom(p.PropertyType)).ToList
End Function

Private Function Befehl(sSql As String, Felder As IEnumerable(Of PropertyInfo)) As SqlCommand
Dim cmd As New SqlCommand(sSql, cpMainConnectionProvider.scoDBConnection)
For Each p As PropertyInfo In Felder
cmd.Parameters.AddWithValue("@" & Spalte(p), p.GetValue(Me))
Next
Return cmd
End Function

Private Function Schluessel() As PropertyInfo
' A name matching no public property gives Nothing, and Spalte then throws on it.
Return Me.GetType.GetProperty(m_sSchluessel)
End Function

Private Function Bedingung() As String
Return " where " & Spalte(Schluessel) & "=@" & Spalte(Schluessel)
End Function

Public Function Insert() As Boolean Implements ICommonDBAccess.Insert
' Null properties are left out so the table's defaults apply. A clsPartner with only iNRPAR00 set
' gives "insert into partner (NRPAR00) values (@NRPAR00)". With every property null the text
' becomes "values (@)", which the server rejects.
Dim f = Felder.Where(Function(p) Not CType(p.GetValue(Me), INullable).IsNull).ToList
Dim sSql As String = "insert into " & m_sTabelle & " (" & String.Join(",", f.Select(AddressOf Spalte)) & ") values (@" & String.Join(",@", f.Select(AddressOf Spalte)) & ")"
' True only when exactly one row was affected.
Return Befehl(sSql, f).ExecuteNonQuery() = 1
End Function

Public Function Update() As Boolean Implements ICommonDBAccess.Update
Dim f = Felder()
' Every SqlTypes property is written, so one left unset overwrites its column with NULL. The key
' column appears in the set list as well as in the where clause, both bound to the same parameter.
Return Befehl("update " & m_sTabelle & " set " & String.Join(",", f.Select(Function(p) Spalte(p) & "=@" & Spalte(p))) & Bedingung(), f).ExecuteNonQuery() = 1
End Function

Public Function Delete() As Boolean Implements ICommonDBAccess.Delete
Return Befehl("delete from " & m_sTabelle & Bedingung(), {Schluessel}).ExecuteNonQuery() = 1
End Function

' Fill opens and closes the connection itself when it is closed. The values arrive as SqlTypes,
' NULL as their Null.
Private Function Lesen(cmd As SqlCommand) As DataTable
Dim dt As New DataTable
Dim sda As New SqlDataAdapter(cmd)
sda.ReturnProviderSpecificTypes = True
sda.Fill(dt)
Return dt
End Function

Public Function SelectOne() As DataTable Implements ICommonDBAccess.SelectOne
' The key property must hold the wanted value beforehand.
Dim dt As DataTable = Lesen(Befehl("select * from " & m_sTabelle & Bedingung(), {Schluessel}))
If dt.Rows.Count > 0 Then
For Each p As PropertyInfo In Felder()
' Only the first row is copied back. A property without a matching column keeps its value.
If dt.Columns.Contains(Spalte(p)) Then p.SetValue(Me, dt.Rows(0)(Spalte(p)))
Next
End If
Return dt
End Function

Public Function SelectAll() As DataTable Implements ICommonDBAccess.SelectAll
Return Lesen(Befehl("select * from " & m_sTabelle, {}))
End Function
End Class
End Namespace
