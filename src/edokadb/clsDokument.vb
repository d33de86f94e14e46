Namespace edokadb
''' <summary>
''' Each SqlTypes property is one column of table dokument, named without the prefix, so renaming a
''' property renames the column it reads and writes.
''' </summary>
Public Class clsDokument
Inherits clsDBInteractionBase

Public Sub New()
' The key is sDokumentid, so SelectOne, Update and Delete match on column Dokumentid, which must
' be set first.
MyBase.New("dokument", "sDokumentid")
End Sub

''' <summary>
''' In Insert this key is sent only when it is not Null, like every other column.
''' </summary>
Public Property sDokumentid As SqlString
Public Property bAktiv As SqlBoolean
Public Property bAmsdokument As SqlBoolean
Public Property bAuserstuebernahme As SqlBoolean
Public Property bAusgangsarchiviert As SqlBoolean
''' <summary>
''' Underscores survive the prefix cut, so this maps to Bereit_zur_archivierung.
''' </summary>
Public Property bBereit_zur_archivierung As SqlBoolean
Public Property bBldossier As SqlBoolean
Public Property bEingangsarchiviert As SqlBoolean
Public Property bGesperrt As SqlBoolean
Public Property bUnvollstaendig As SqlBoolean
Public Property bVertraulich As SqlBoolean
Public Property bZu_retournieren As SqlBoolean
Public Property bZustaendig_kube As SqlBoolean
Public Property daArchivierungsdatum As SqlDateTime
Public Property daErstelltam As SqlDateTime
Public Property daErstellungsdatum As SqlDateTime
Public Property daMutiertam As SqlDateTime
Public Property daTermin As SqlDateTime
Public Property iAnzeigeStatus As SqlInt32
Public Property iAufbewahrung_elektronisch As SqlInt32
Public Property iAufbewahrung_phaysisch As SqlInt32
Public Property iBck As SqlInt32
Public Property iBearbeitung_nach_abschluss As SqlInt32
Public Property iBearbeitungszeit_in_minuten As SqlInt32
Public Property iColdstatus As SqlInt32
Public Property iDokdurchkubeweitergegeben As SqlInt32
Public Property iDokumenttypnr As SqlInt32
Public Property iErsteller As SqlInt32
Public Property iErstellerteam As SqlInt32
Public Property iMa_ausgangsarchivierung As SqlInt32
Public Property iMa_eingangsarchivierung As SqlInt32
Public Property iMitarbeiternr As SqlInt32
Public Property iMonierung_in_tagen As SqlInt32
Public Property iMutierer As SqlInt32
Public Property iMutierertieam As SqlInt32
''' <summary>
''' TrimStart stops at the first capital, giving column Nrpar00.
''' </summary>
Public Property iNrpar00 As SqlInt32
Public Property iPostzustellung As SqlInt32
Public Property iStatus_edoka_batch_ausgang As SqlInt32
Public Property iStatusnr As SqlInt32
Public Property iVerantwortlich As SqlInt32
Public Property iZustaendiger As SqlInt32
Public Property sAnredezustelladresse As SqlString
''' <summary>
''' Only the leading "s" is cut, so the column is BedRDokumentid.
''' </summary>
Public Property sBedRDokumentid As SqlString
Public Property sBemerkung As SqlString
Public Property sBezeichnung As SqlString
Public Property sColddokumentid As SqlString
Public Property sColdfolder As SqlString
Public Property sColdschema As SqlString
Public Property sDokumentname As SqlString
''' <summary>
''' Update writes all of these, so a document loaded with SelectOne before changing it keeps its
''' other columns.
''' </summary>
Public Property sZustelladresse As SqlString
End Class
End Namespace
