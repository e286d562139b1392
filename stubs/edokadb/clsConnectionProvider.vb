' Stand-in for the maker's shared library edokadb (not served): only the members EDKB04 calls.
Imports System.Data
Imports System.Data.SqlClient

''' <summary>One shared SQL Server connection that callers open and close around their commands.</summary>
Public Class clsConnectionProvider
    Public scoDBConnection As New SqlConnection

    Public Sub OpenConnection()
        If scoDBConnection.State <> ConnectionState.Open Then scoDBConnection.Open()
    End Sub

    Public Sub CloseConnection(ByVal closeNow As Boolean)
        If closeNow Then scoDBConnection.Close()
    End Sub
End Class
