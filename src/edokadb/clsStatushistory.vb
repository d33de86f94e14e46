Namespace edokadb
Public Class clsStatushistory
Inherits clsDBInteractionBase

Public Sub New()
' Rows are keyed by Statushistorynr, so Insert must set iStatushistorynr for the row to be found
' again by SelectOne.
MyBase.New("statushistory", "iStatushistorynr")
End Sub

Public Property iStatushistorynr As SqlInt32
Public Property bAktiv As SqlBoolean
Public Property daErstellt_am As SqlDateTime
Public Property daMutiert_am As SqlDateTime
Public Property iMandantnr As SqlInt32
Public Property iMutierer As SqlInt32
Public Property iStatus As SqlInt32
Public Property iVerantwortlich As SqlInt32
''' <summary>
''' Not the key here, so several history rows can share one document.
''' </summary>
Public Property sDokumentid As SqlString
End Class
End Namespace
