' Declares the insert, update, delete and DataTable-returning select operations of a data-access
' class.
Imports System.Data

Namespace edokadb
Public Interface ICommonDBAccess

Function Insert() As Boolean
Function Update() As Boolean
Function Delete() As Boolean

Function SelectOne() As DataTable
Function SelectAll() As DataTable
End Interface
End Namespace
