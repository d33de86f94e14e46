Namespace edokadb
Public Class clsPartner
Inherits clsDBInteractionBase

Public Sub New()
' The key property iNRPAR00 maps to column NRPAR00.
MyBase.New("partner", "iNRPAR00")
End Sub

Public Property iNRPAR00 As SqlInt32
Public Property sBKPAR00 As SqlString
End Class
End Namespace
