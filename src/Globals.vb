''' <summary>
''' Holds process-wide state shared across the program: command-line arguments, the executable's
''' folder with a trailing backslash, connection providers and strings, the current document ids,
''' error and warning counters, and the logging objects. LogId gives the current archiveFilename in
''' brackets, or nothing while it is empty. LogAdapter.log appends it to each message before passing
''' the message to m_logOld. The log class writes only to debug output. m_log and m_logOld are
''' declared without instances and must be assigned before logging.
''' </summary>
Module Globals
    Public args() As String = System.Environment.GetCommandLineArgs
    Public appPath As String = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetEntryAssembly.Location) & "\"
    Public Applikationsdaten As System.Data.DataTable
    Public AppldataRow As Integer

    Public Params As New ClsParameter
    Public conn_edoka As New edokadb.clsConnectionProvider
    Public conn_journale As New edokadb.clsConnectionProvider
    Public conn_tgdata As New edokadb.clsConnectionProvider

    Public sConnectionString_edoka As String
    Public sConnectionString_journale As String
    Public sConnectionString_tgdata As String

    Public DokumentID As String
    Public ColdDokumentID As String

    Public KeyNr As Long
    Public archiveFilename As String = ""
    Public Fehler As Integer = 0
    Public Warning As Integer = 0
    Public oread As System.IO.StreamReader
    Public ReadOnly Property LogId As String
        Get
            Dim value As String = ""
            If archiveFilename <> "" Then
                value = " [" & archiveFilename & "]"
            End If
            Return value
        End Get
    End Property

    Public Class LogAdapter
        Public Sub log(ByVal msg As String, Optional type As Integer = 0)
            m_logOld.write(msg & LogId, type)
        End Sub
        Public Sub start()
            m_logOld.start()
        End Sub
        Public Sub ende()
            m_logOld.ende()
        End Sub
    End Class
    Public Class log
        Public Sub write(ByVal msg As String, Optional type As Integer = 0)
            System.Diagnostics.Debug.Print("{0}: {1}", type, msg)
        End Sub
        Public Sub start()
        End Sub
        Public Sub ende()
        End Sub
    End Class

    Public m_log As LogAdapter
    Public m_logOld As log

End Module
