Namespace edokadb
Public Class clsMitarbeiter
Inherits clsDBInteractionBase

Public Sub New()
' Column Mitarbeiternr is the key for SelectOne, Update and Delete.
MyBase.New("mitarbeiter", "iMitarbeiternr")
End Sub

Public Property iMitarbeiternr As SqlInt32
Public Property sTgnummer As SqlString
Public Property sName As SqlString
Public Property sVorname As SqlString
End Class
End Namespace
