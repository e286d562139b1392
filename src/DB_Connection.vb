Imports System.Configuration

''' <summary>
''' Sets the EDOKA connection string from the config file and hands it to the shared connection.
''' </summary>
Public Class DB_Connection
    Public Sub New()
        Globals.sConnectionString_edoka = ConfigurationManager.AppSettings("ConnectionString_edoka")
        Globals.conn_edoka.scoDBConnection.ConnectionString = Globals.sConnectionString_edoka
    End Sub
End Class
