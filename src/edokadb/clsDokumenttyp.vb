Namespace edokadb
Public Class clsDokumenttyp
Inherits clsDBInteractionBase

Public Sub New()
' Rows are found and changed by Dokumenttypnr, which must be set before SelectOne, Update or
' Delete.
MyBase.New("dokumenttyp", "iDokumenttypnr")
End Sub

Public Property iDokumenttypnr As SqlInt32
Public Property bNurnative As SqlBoolean
Public Property bZu_retournieren As SqlBoolean
Public Property iAufbewahrungsfrist_elektronisch As SqlInt32
Public Property iAufbewahrungsfrist_physisch As SqlInt32
Public Property iTage_mutation As SqlInt32
Public Property iDbearbeitungszeit As SqlInt32
Public Property iAnzahl_tage As SqlInt32
Public Property sBezeichnung As SqlString
End Class
End Namespace
