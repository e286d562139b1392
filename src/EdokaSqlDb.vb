''' <summary>
''' Reads a document's current status code from a SQL Server database, and runs stored procedures
''' that send mail and cancel a document. Every method opens its own connection from
''' ConnectionString and disposes it before returning, so no connection or transaction spans two
''' calls. IsDokumentAbgeschlossen and IsDokumentAufgehoben each run a fresh status query through
''' GetDokumentStatusBezeichnungsNr and test the code for -2 and -3 respectively.
''' </summary>
Public Class EdokaSqlDb
    ''' <summary>
    ''' Read each time a method builds a connection, so a new value applies from the next call on.
    ''' </summary>
    Public Property ConnectionString As String

    Public Sub New(ByVal connectionString As String)
        Me.ConnectionString = connectionString
    End Sub

    ''' <summary>
    ''' Status of the most recent statushistory entry for the document. Returns 0 when there is no
    ''' entry, which matches neither -2 nor -3.
    ''' </summary>
    Public Function GetDokumentStatusBezeichnungsNr(ByVal dokumentId As String) As Integer
        ' Stays 0 unless the query returns exactly one row.
        Dim statusBezeichnungNr As Integer = 0
        Using con As New SqlClient.SqlConnection(Me.ConnectionString)
            ' Rows are sorted newest first by erstellt_am and top 1 keeps only the newest. For
            ' example, entries with codes -2 and then 5 yield 5, so an earlier status no longer
            ' counts.
            Using cmd As New SqlClient.SqlCommand("select top 1 ds.status_bezeichnungnr from dbo.statushistory sh" & vbNewLine &
                    "inner join dbo.dokument_status ds on ds.dokument_statusnr = sh.status" & vbNewLine &
                    "where dokumentid = @dokumentid" & vbNewLine &
                    "order by sh.erstellt_am desc", con)
                Using dt As New DataTable, oda As New SqlClient.SqlDataAdapter
                    cmd.Parameters.AddWithValue("@dokumentid", dokumentId)
                    ' Fill opens and closes the connection itself, so no explicit Open is needed
                    ' here.
                    oda.SelectCommand = cmd
                    oda.Fill(dt)
                    ' Because of top 1 there is at most one row, so this test only separates a
                    ' found entry from an empty result.
                    If dt.Rows.Count = 1 Then
                        statusBezeichnungNr = dt.Rows(0)(0)
                    End If
                End Using
            End Using
        End Using
        Return statusBezeichnungNr
    End Function

    Public Function IsDokumentAbgeschlossen(ByVal dokumentId As String) As Boolean
        Dim success As Boolean = False
        Dim statusBezeichnungNr As Integer = Me.GetDokumentStatusBezeichnungsNr(dokumentId)
        ' Each check queries the database again, so testing both states costs two round trips.
        If statusBezeichnungNr = -2 Then
            success = True
        End If
        Return success
    End Function

    Public Function IsDokumentAufgehoben(ByVal dokumentId As String) As Boolean
        Dim success As Boolean = False
        Dim statusBezeichnungNr As Integer = Me.GetDokumentStatusBezeichnungsNr(dokumentId)
        If statusBezeichnungNr = -3 Then
            success = True
        End If
        Return success
    End Function

    Public Sub SendMail(ByVal email As String, ByVal betreff As String, ByVal meldung As String)
        ' The message is cut to its first 1020 characters before it is passed on.
        If meldung.Length > 1020 Then
            ' For example, a 1500-character message is cut to characters 0 through 1019.
            meldung = meldung.Substring(0, 1020)
        End If
        Using con As New SqlClient.SqlConnection(Me.ConnectionString)
            Using cmd As New SqlClient.SqlCommand("dbo.sp_sendmail", con)
                ' ExecuteNonQuery needs an open connection, unlike the adapter fills above.
                con.Open()
                ' With this setting the command text is run as a procedure name, and the
                ' parameters are bound to that procedure by name.
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@email", email)
                cmd.Parameters.AddWithValue("@betreff", betreff)
                cmd.Parameters.AddWithValue("@meldung", meldung)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Makes no status check of its own; IsDokumentAufgehoben can be called first to see whether
    ''' the document is already cancelled.
    ''' </summary>
    Public Sub CancelDocument(ByVal dokumentId As String, ByVal meldung As String)
        Using con As New SqlClient.SqlConnection(Me.ConnectionString)
            Using cmd As New SqlClient.SqlCommand("dbo.sp_dokument_aufheben_nach_dokumentid", con)
                con.Open()
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Parameters.AddWithValue("@dokumentid", dokumentId)
                cmd.Parameters.AddWithValue("@Meldung ", meldung)
                cmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

End Class
