Namespace edokadb
''' <summary>
''' Draws keys from the counter rows of key_tabelle.
''' </summary>
Public Class clsMyKey_Tabelle
Public Property cpMainConnectionProvider As clsConnectionProvider

' Runs on the caller's open connection.
Public Function get_dbkey(sTabelle As String) As Long
Dim cmd As New SqlCommand("select keyvalue from key_tabelle where tabelle=@tabelle", cpMainConnectionProvider.scoDBConnection)
cmd.Parameters.AddWithValue("@tabelle", sTabelle)
Dim l As Long = CLng(cmd.ExecuteScalar()) + 1
cmd.CommandText = "update key_tabelle set keyvalue=@keyvalue where tabelle=@tabelle"
cmd.Parameters.AddWithValue("@keyvalue", l)
cmd.ExecuteNonQuery()
Return l
End Function
End Class
End Namespace
