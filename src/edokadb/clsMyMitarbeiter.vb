Namespace edokadb
''' <summary>
''' The implicit constructor calls clsMitarbeiter's, so the table and key are the same.
''' </summary>
Public Class clsMyMitarbeiter
Inherits clsMitarbeiter
End Class
End Namespace
