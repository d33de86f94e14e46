Namespace edokadb
''' <summary>
''' The one connection shared by the data classes and Module1's own commands.
''' </summary>
Public Class clsConnectionProvider
Public scoDBConnection As New SqlConnection

Public WriteOnly Property sConnectionString As String
Set(value As String)
scoDBConnection.ConnectionString = value
End Set
End Property

Public Sub OpenConnection()
If scoDBConnection.State <> ConnectionState.Open Then scoDBConnection.Open()
End Sub

' Nothing begins a transaction, so there is nothing to commit.
Public Sub CloseConnection(bCommitPendingTransaction As Boolean)
scoDBConnection.Close()
End Sub
End Class
End Namespace
