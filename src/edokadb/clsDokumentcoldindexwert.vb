Namespace edokadb
Public Class clsDokumentcoldindexwert
Inherits clsDBInteractionBase

Public Sub New()
' The key is sDokumentid, so Update and Delete touch every row with that document id, and report
' True only when that is exactly one row.
MyBase.New("dokumentcoldindexwert", "sDokumentid")
End Sub

Public Property sDokumentid As SqlString
Public Property bAktiv As SqlBoolean
Public Property daErstellt_am As SqlDateTime
Public Property daMutiert_am As SqlDateTime
Public Property iIndextyp As SqlInt32
Public Property iMandantnr As SqlInt32
Public Property iMutierer As SqlInt32
''' <summary>
''' The upper-case part after "s" is the column name, here BEBEZ00.
''' </summary>
Public Property sBEBEZ00 As SqlString
Public Property sBEDAT00 As SqlString
Public Property sBEGSF00 As SqlString
Public Property sBEORT00 As SqlString
Public Property sBESTA00 As SqlString
Public Property sBEUSR00 As SqlString
Public Property sBKPAR00 As SqlString
Public Property sDMSTA01 As SqlString
Public Property sNAVVG00 As SqlString
Public Property sNRDOC00 As SqlString
Public Property sNRPAR00 As SqlString
Public Property sNRSTA00 As SqlString
End Class
End Namespace
