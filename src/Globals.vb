' Shared program-wide state. Module1 configures the connection provider conn and hands it to each
' edokadb object it creates. The remaining fields hold employee and application data.
Imports System.Data.OleDb
Module Globals
    Public conn As New edokadb.clsConnectionProvider
    Public connJournale As New edokadb.clsConnectionProvider
    Public Mitarbeiter As New edokadb.clsMyMitarbeiter
    Public CurrentMitarbeiterdata As New DataTable
    Public Applikationsdaten As DataTable
    Public AppldataRow As Integer
    Public sConnectionString As String
    Public profilnr As Integer
    Public TGNummer As String
End Module
