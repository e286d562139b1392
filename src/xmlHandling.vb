' Applies one incoming XML master-data message to SQL Server tables. The constructor loads the XML
' into doc, reads resultName, runs exactly one update path and leaves the outcome in Result.
' Partner messages write the partner row and then cascade into employee, VIP, authorised-email,
' address-link and person-relation tables, all keyed by the partnernr field that Update_Partner
' sets first, so those helpers only work after it. Container, account, loan, safe-box and document
' messages go through update_vv and then Update_VVAdressbeziehungen. Link tables are synchronised
' by stamping every reported row with one captured timestamp and deactivating the unstamped rest,
' and failures are logged through Globals.m_log and returned as False rather than thrown.
Imports System.Data.SqlClient
Imports Common


Public Class xmlHandling

    ''' <summary>
    ''' Backing field for Result. The constructor sets it to True first and each step may lower it
    ''' to False, so it ends True only when every step of the chosen path succeeded, or when that
    ''' path does nothing.
    ''' </summary>
    Private m_result As Boolean
    ''' <summary>
    ''' Read from the "typ" element. "BP" makes Update_PersonBeziehung store this partner in bp_nr;
    ''' any other value stores it in person_nummer.
    ''' </summary>
    Private Partner_Typ As String
    ''' <summary>
    ''' Read from "art". "NAT" and "JUR" select their own branches in Update_Partner; every other
    ''' value, including an empty one, takes the "U" branch.
    ''' </summary>
    Private Partner_Art As String
    Private Resultvalue As String

    ''' <summary>
    ''' One row per "personbeziehung" node, built by XmlHelper. Its key_to, reltyp and end_date
    ''' columns drive Update_PersonBeziehung.
    ''' </summary>
    Private PersonBeziehung As DataTable = New DataTable
    ''' <summary>
    ''' One row per "adresse" node, with avqObjId and Typ columns. Both the partner path
    ''' (Update_Adressbeziehungen) and the vv path (Update_VVAdressbeziehungen) read it. When a
    ''' message does not fill it, it stays an empty table with no rows.
    ''' </summary>
    Private AddrBeziehung As DataTable = New DataTable
    ''' <summary>
    ''' Text appended to the success log lines. Each update method overwrites it, and a method that
    ''' sets nothing logs whatever the previous step left here.
    ''' </summary>
    Private sAction As String = ""
    ''' <summary>
    ''' Parsed message. Every helper reads its values from this document through
    ''' XmlHelper.GetItemValueByTagName.
    ''' </summary>
    Private doc As Xml.XmlDocument = New Xml.XmlDocument
    ''' <summary>
    ''' Set by Update_Partner from avqObjKey. Update_Angestelltenart, Update_VIP,
    ''' Update_Adressbeziehungen, Update_PersonBeziehung and UpdatePartnerBerechtigteEmail all key
    ''' on it, so they only make sense after Update_Partner has run.
    ''' </summary>
    Private partnernr As Integer
    ''' <summary>
    ''' Rows of the "Verfuegungsrecht" nodes. Update_Verfuegungsrechte compares them by
    ''' avq_auth_extl_ref.
    ''' </summary>
    Private vvr As DataTable = New DataTable
    ''' <summary>
    ''' Partner number from BpKey. It is passed to the stored procedure that lists the partner's
    ''' existing rights.
    ''' </summary>
    Private pnr As Integer = 0
    Dim Angestelltenart As String = ""
    Dim vipCode As String = ""
    ''' <summary>
    ''' Raw input string, kept so that LsvSendMail can forward the whole message.
    ''' </summary>
    Dim OriginalXml As String = ""

    ''' <summary>
    ''' Success flag of the whole message. Callers read it after construction.
    ''' </summary>
    Public Property Result() As Boolean
        Get
            Return m_result
        End Get
        Set(ByVal value As Boolean)
            m_result = value
        End Set
    End Property

    ''' <summary>
    ''' All work happens in the constructor: parse, dispatch by resultName, write to the database. A
    ''' malformed XML string makes LoadXml throw, which is logged and gives Result False.
    ''' </summary>
    Public Sub New(ByVal strdata As String)
        Try

            ' Starting at True means that message types with no work, such as Mitarbeiter
            ' Stammdaten, report success.
            Result = True
            OriginalXml = strdata

            If Result Then
                doc.LoadXml(strdata)
                ' resultName is read once and selects exactly one path. The match is exact and
                ' case-sensitive.
                Dim resultName As String = XmlHelper.GetItemValueByTagName(doc, "resultName")
                Select Case resultName

                    Case "Partner Stammdaten"
                        Partner_Typ = XmlHelper.GetItemValueByTagName(doc, "typ")
                        Partner_Art = XmlHelper.GetItemValueByTagName(doc, "art")
                        PersonBeziehung = XmlHelper.ConvertXmlNodeListToDataTable(doc, "personbeziehung")
                        AddrBeziehung = XmlHelper.ConvertXmlNodeListToDataTable(doc, "adresse")
                        Angestelltenart = XmlHelper.GetItemValueByTagName(doc, "angestelltenArt")
                        vipCode = XmlHelper.GetItemValueByTagName(doc, "vipCode")
                        ' The three partner steps are chained. Update_Angestelltenart and
                        ' Update_VIP only run when the previous step returned True, because both
                        ' key on the partnernr that Update_Partner sets.
                        Result = Update_Partner()
                        If Result Then
                            Result = Update_Angestelltenart(Angestelltenart)
                            If Result Then Result = Update_VIP(vipCode)
                        End If
                    Case "Adresse Stammdaten"
                        ' Email and postal addresses arrive under the same resultName and are told
                        ' apart only by medium. Any medium other than "email" is stored as a
                        ' postal address.
                        Dim medium As String = XmlHelper.GetItemValueByTagName(doc, "medium")
                        If medium = "email" Then
                            Result = Update_Email()
                        Else
                            Result = update_Adresse()
                        End If
                    Case "Container Stammdaten"
                        ' The container, account, loan and safe-box cases share one path: first
                        ' load the address links, then update_vv writes the vv row and syncs its
                        ' links.
                        AddrBeziehung = XmlHelper.ConvertXmlNodeListToDataTable(doc, "adresse")
                        Result = update_vv()
                    Case "Document Stammdaten"
                        ' Document messages are only applied when they carry a partnerNummer;
                        ' otherwise Result stays True and nothing is written. AddrBeziehung is not
                        ' loaded here, so update_vv syncs the vv address links against an empty
                        ' table, which deactivates every active link of that vv.
                        If XmlHelper.GetItemValueByTagName(doc, "partnerNummer") <> "" Then
                            Result = update_vv()
                        End If
                    Case "Konto Stammdaten"
                        AddrBeziehung = XmlHelper.ConvertXmlNodeListToDataTable(doc, "adresse")
                        Result = update_vv()
                    Case "Loan Stammdaten"
                        AddrBeziehung = XmlHelper.ConvertXmlNodeListToDataTable(doc, "adresse")
                        Result = update_vv()
                    ' Empty case: the message is accepted with Result True and no database change.
                    Case "Mitarbeiter Stammdaten"
                    Case "Verfuegungsrechte"
                        vvr = XmlHelper.ConvertXmlNodeListToDataTable(doc, "Verfuegungsrecht")
                        ' This is an implicit String-to-Integer conversion. A missing or
                        ' non-numeric BpKey throws, and the outer catch turns that into Result
                        ' False.
                        pnr = XmlHelper.GetItemValueByTagName(doc, "BpKey")
                        Result = Update_Verfuegungsrechte()
                    Case "Schrankfach Stammdaten"
                        AddrBeziehung = XmlHelper.ConvertXmlNodeListToDataTable(doc, "adresse")
                        Result = update_vv()
                    Case "EDK-Dokument Referenz"
                        ' objektRef, externeNr and formatierteNr are passed unchanged as the
                        ' document id and the two external references.
                        Dim DocID As String = XmlHelper.GetItemValueByTagName(doc, "objektRef")
                        Dim Ref1 As String = XmlHelper.GetItemValueByTagName(doc, "externeNr")
                        Dim Ref2 As String = XmlHelper.GetItemValueByTagName(doc, "formatierteNr")
                        Result = Update_Dokumentreferenz(DocID, Ref1, Ref2)

                    Case "LSV Stammdaten"

                        ' update_lsv hands the whole parsed document to the LSV component and has
                        ' no handler of its own.
                        Result = update_lsv()
                    Case Else
                        ' Unknown resultName values are logged at level 3 and rejected.
                        Globals.m_log.log("EDKB04: Error bei XML->Obj: xmltype:" & resultName, 3)
                        Result = False
                End Select
            End If
        Catch ex As Exception
            ' The log text names only XML reading, but any exception that leaves the dispatch ends
            ' here, not only one from LoadXml.
            Globals.m_log.log("EDKB04: Fehler beim Einlesen des XML", 3)
            Result = False
        End Try
    End Sub

    ''' <summary>
    ''' Delegates the LSV cancellation to LsvBe.CanceledDocuments, giving it the shared connection
    ''' string and the parsed doc as contract. A False from Render also triggers LsvSendMail before
    ''' the False goes back to the constructor.
    ''' </summary>
    Private Function update_lsv() As Boolean
        Dim blnResult As Boolean = True
        Dim cmd As New LsvBe.CanceledDocuments
        cmd.ConnectionString = Globals.sConnectionString_edoka
        cmd.Contract = Me.doc
        blnResult = cmd.Render()
        ' CanceledDocuments collects result messages during Render. Each one is logged with its
        ' own Type used as the log level.
        For Each r As Result In cmd.Results
            Globals.m_log.log($"EDKB04: {r.Text}", r.Type)
        Next

        If blnResult = False Then
            LsvSendMail()
        End If

        Return blnResult
    End Function
    ''' <summary>
    ''' Sends a fixed notice saying that no matching archive document was found for the cancelled
    ''' authorisation. OriginalXml is passed along so that the full message is included. Errors from
    ''' SendMail are not caught here; they travel through update_lsv to the constructor's catch.
    ''' </summary>
    Sub LsvSendMail()
        Dim Processor As EdokaSqlDb = New EdokaSqlDb(Globals.sConnectionString_edoka)
        Processor.SendMail("zahlungsverkehr@bank.example", "Zur Abklärung: Für die aufgehobene LSV-Belastungsermächtigung wurde im Archiv kein zutreffendes Dokument für die Aufhebung gefunden.", OriginalXml)
    End Sub

    ''' <summary>
    ''' Copies one XML element into a row column. An empty or missing element stores DBNull instead
    ''' of an empty string. All three Update*Row helpers keep this rule and differ only in how they
    ''' convert the value.
    ''' </summary>
    Private Sub UpdateStringRow(ByVal XmlElement As String, ByRef DbRow As DataRow, ByVal ColumnName As String)
        Dim value As String = XmlHelper.GetItemValueByTagName(doc, XmlElement)
        If value <> "" Then
            DbRow(ColumnName) = value
        Else
            DbRow(ColumnName) = System.DBNull.Value
        End If
    End Sub
    ''' <summary>
    ''' Convert.ToInt32 throws on non-numeric text such as "12a". The exception is not caught here;
    ''' it ends Update_Partner with False.
    ''' </summary>
    Private Sub UpdateIntRow(ByVal XmlElement As String, ByRef DbRow As DataRow, ByVal ColumnName As String)
        Dim value As String = XmlHelper.GetItemValueByTagName(doc, XmlElement)
        If value <> "" Then
            DbRow(ColumnName) = Convert.ToInt32(value)
        Else
            DbRow(ColumnName) = System.DBNull.Value
        End If
    End Sub
    ''' <summary>
    ''' Accepts only eight digits in yyyyMMdd order. Any other shape, including a dashed date, makes
    ''' ParseExact throw, and Update_Partner turns that into False.
    ''' </summary>
    Private Sub UpdateDateRow(ByVal XmlElement As String, ByRef DbRow As DataRow, ByVal ColumnName As String)
        Dim strInput As String = XmlHelper.GetItemValueByTagName(doc, XmlElement)
        If strInput <> "" Then
            Dim dtConverted As DateTime = DateTime.ParseExact(strInput, "yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture)
            DbRow(ColumnName) = dtConverted
        Else
            DbRow(ColumnName) = System.DBNull.Value
        End If
    End Sub
    ''' <summary>
    ''' Maps is_boeko to the boersenkotiert flag without regard to case: "y" or "Y" gives 1, and
    ''' anything else, including an empty element, gives 0. Unlike the other helpers it never stores
    ''' DBNull.
    ''' </summary>
    Private Sub UpdatePartnerBoersenkotiert(ByRef DbRow As DataRow)
        Dim value As String
        Const ColumnName As String = "boersenkotiert"
        value = XmlHelper.GetItemValueByTagName(doc, "is_boeko")
        If value.ToUpper = "Y" Then
            DbRow(ColumnName) = 1
        Else
            DbRow(ColumnName) = 0
        End If
    End Sub
    ''' <summary>
    ''' Syncs partner_berechtigte_email_adresse for one partner with the semicolon list in
    ''' berechtigteEmailAdressen, ignoring case. Addresses in both are kept, database rows missing
    ''' from the list are deleted, and list entries missing from the database are inserted. Example:
    ''' the list "Foo; foo ;;Bar" gives the keys foo→"Foo" and bar→"Bar". With database rows "FOO"
    ''' and "Baz", "FOO" stays as stored, "Baz" is deleted and "Bar" is inserted. An empty list
    ''' deletes every row of the partner.
    ''' </summary>
    Private Sub UpdatePartnerBerechtigteEmail(partnerNr As Integer)

        Try
            ' The statements are built from literal table and column names. Only the partner_nr,
            ' email_adresse and id values travel as parameters.
            Dim sqlSelect As String = String.Format("select {0}, {1}, {2} from dbo.{3}",
                                                    "id",
                                                    "partner_nr",
                                                    "email_adresse",
                                                    "partner_berechtigte_email_adresse")
            Dim sqlSelectPartnerNr As String = String.Format("{0} where {1} = @{1}", sqlSelect, "partner_nr")
            ' This select is appended to the insert so that the same batch returns the new row.
            ' The adapter copies the returned database id into the inserted DataRow.
            Dim sqlSelectAfterInsert As String = String.Format("{0} where {1} = scope_identity()", sqlSelect, "id")
            Dim sqlInsert As String = String.Format("insert into dbo.{0} ({1}, {2}) values (@{1}, @{2})",
                                                    "partner_berechtigte_email_adresse",
                                                    "partner_nr",
                                                    "email_adresse",
                                                    "partner_nr",
                                                    "email_adresse")
            ' Insert and select run as one batch on one connection, which scope_identity() needs
            ' in order to see the id just created.
            Dim sqlInsertWithSelectAfterInsert As String = String.Format("{0}; {1};", sqlInsert, sqlSelectAfterInsert)
            Dim sqlDelete As String = String.Format("delete {0} where {1} = @{1}",
                                                    "partner_berechtigte_email_adresse",
                                                    "id")

            Dim connectionString As String = Globals.sConnectionString_edoka
            Dim semicolonSeparatedListOfMailAddresses As String = XmlHelper.GetItemValueByTagName(doc, "berechtigteEmailAdressen")
            Const emailAdresseLength As Integer = 100

            Dim dictXmlValuesWithLowerCaseAsKey As New Dictionary(Of String, String)
            Dim dbRowsToRemove As New List(Of DataRow)
            ' "".Split() gives a one-element array holding an empty string. The length check below
            ' skips it, so a missing list yields an empty dictionary.
            Dim mailAddressArray As String() = "".Split()

            '   ----------------------------------------------------------------------
            '   build dictionary for mail addresses with lower cases as key
            '   ----------------------------------------------------------------------

            If Not String.IsNullOrEmpty(semicolonSeparatedListOfMailAddresses) Then
                ' Semicolon is the only separator; a comma-separated list stays a single entry.
                mailAddressArray = semicolonSeparatedListOfMailAddresses.Split(";")
            End If

            ' TryGetValue keeps the first spelling of each address. Later case variants of the
            ' same address are dropped.
            For Each mailAddress As String In mailAddressArray

                ' Surrounding blanks are stripped before comparing and storing, so " Bar " is
                ' saved as "Bar".
                Dim trimmedEmailAddress As String = mailAddress.Trim
                Dim lowerCaseEmailAddress As String = trimmedEmailAddress.ToLower
                Dim foundAddress As String = ""

                If trimmedEmailAddress.Length > 0 Then
                    If Not dictXmlValuesWithLowerCaseAsKey.TryGetValue(lowerCaseEmailAddress, foundAddress) Then

                        dictXmlValuesWithLowerCaseAsKey(lowerCaseEmailAddress) = trimmedEmailAddress

                    End If

                End If

            Next

            '   ----------------------------------------------------------------------
            '   get rows from db
            '   ----------------------------------------------------------------------

            Using connection As SqlConnection = New SqlConnection(connectionString)
                Using table As New DataTable

                    Using sqlAdapter As SqlDataAdapter = New SqlDataAdapter(sqlSelectPartnerNr, connection)

                        Using sqlCmdInsert As SqlCommand = New SqlCommand(sqlInsertWithSelectAfterInsert, connection)

                            Using sqlCmdDelete As SqlCommand = New SqlCommand(sqlDelete, connection)

                                ' Only the select uses a value parameter. The insert and delete
                                ' parameters are bound to source columns, so the adapter fills
                                ' them from each changed row.
                                sqlAdapter.SelectCommand.Parameters.Add(New SqlParameter("@partner_nr", partnerNr))

                                '   ----------------------------------------------------------------------
                                '   set insert Command
                                '   ----------------------------------------------------------------------

                                sqlAdapter.InsertCommand = sqlCmdInsert
                                ' Source columns partner_nr and email_adresse supply the values of
                                ' each added row.
                                sqlAdapter.InsertCommand.Parameters.Add(New SqlParameter("@partner_nr", SqlDbType.Int, 4, "partner_nr"))
                                sqlAdapter.InsertCommand.Parameters.Add(New SqlParameter("@email_adresse", SqlDbType.NVarChar, emailAdresseLength, "email_adresse"))

                                '   ----------------------------------------------------------------------
                                '   set delete command
                                '   ----------------------------------------------------------------------

                                sqlAdapter.DeleteCommand = sqlCmdDelete
                                ' Rows are deleted by id alone.
                                sqlAdapter.DeleteCommand.Parameters.Add(New SqlParameter("@id", SqlDbType.Int, 4, "id"))

                                ' AddWithKey loads the key information of id. The negative seed
                                ' below and the delete command's @id rely on it.
                                sqlAdapter.MissingSchemaAction = MissingSchemaAction.AddWithKey

                                'fill to register defined return values for insert and delete statements in dataAdapter
                                sqlAdapter.Fill(table)
                                ' Temporary ids count down from -1, so none meets an id the database hands back.
                                table.Columns("id").AutoIncrementStep = -1
                                table.Columns("id").AutoIncrementSeed = -1

                                '   ----------------------------------------------------------------------
                                '   for each row, if it exists in the dictionary it is already in DB and we remove it from the dictionary
                                '   If not, it is not wantend anymore and is deleted in the next step
                                '   ----------------------------------------------------------------------

                                For Each dbRow As DataRow In table.Rows

                                    Dim foundAddress As String = ""
                                    ' The stored spelling is lowered before the lookup, so "FOO"
                                    ' meets the key "foo".
                                    Dim emailAddress As String = CType(dbRow("email_adresse"), String)
                                    Dim lowerCaseEmailAddress As String = emailAddress.ToLower

                                    If dictXmlValuesWithLowerCaseAsKey.TryGetValue(lowerCaseEmailAddress, foundAddress) Then

                                        ' Removing the key marks the address as already stored, so
                                        ' only the keys left after this loop are inserted.
                                        dictXmlValuesWithLowerCaseAsKey.Remove(lowerCaseEmailAddress)

                                    Else

                                        ' Rows whose address is absent from the list are collected
                                        ' for deletion.
                                        dbRowsToRemove.Add(dbRow)

                                    End If

                                Next

                                '   ----------------------------------------------------------------------
                                '   delete rows from db which are not wanted anymore
                                '   ----------------------------------------------------------------------

                                For Each rowToDelete As DataRow In dbRowsToRemove
                                    ' Delete only marks these Unchanged rows as Deleted. Nothing
                                    ' leaves the database until Update runs the delete command
                                    ' with their id.
                                    rowToDelete.Delete()
                                Next

                                '   ----------------------------------------------------------------------
                                '   add new entries
                                '   ----------------------------------------------------------------------

                                For Each emailAddress As String In dictXmlValuesWithLowerCaseAsKey.Values
                                    Dim row = table.NewRow
                                    row("email_adresse") = emailAddress
                                    row("partner_nr") = partnerNr

                                    ' Rows added here are sent by the Update call after the loop,
                                    ' together with the deletes, through the commands set above.
                                    ' This happens before the caller saves the partner row, and it
                                    ' is not undone if a later step of Update_Partner fails.
                                    table.Rows.Add(row)
                                Next

                                '   ----------------------------------------------------------------------
                                '   save changes
                                '   ----------------------------------------------------------------------

                                sqlAdapter.Update(table)

                            End Using

                        End Using

                    End Using

                End Using

            End Using

        Catch ex As Exception

            ' Rethrowing hands the error to the handler in Update_Partner, which logs it and
            ' returns False.
            Throw ex

        End Try

    End Sub
    ''' <summary>
    ''' Writes the partner row from a Partner Stammdaten message and returns success. A partner that
    ''' hlp_Check_Saldierung reports as closed only gets sp_saldierter_partner and returns without
    ''' touching the partner table. Otherwise the row is inserted or updated and the
    ''' authorised-email list is synced. The row is then saved, the first active address town is
    ''' appended to bkpar00 and saved again, and finally the address links and person relations are
    ''' synced. Any exception on that path is logged and gives False.
    ''' </summary>
    Private Function Update_Partner() As Boolean
        Dim rc As Boolean
        Try

            'Partner Stammdaten updaten
            '--------------------------------------------------
            partnernr = XmlHelper.GetItemValueByTagName(doc, "avqObjKey")
            Dim drRow As DataRow
            Dim ds2 As DataSet = New DataSet


            'Den Partner suchen in der DB
            '--------------------------------------------------
            Dim sSQL As String = "select * from partner where nrpar00 = " & partnernr.ToString
            ' partnernr is an Integer, so only digits are appended to the statement.
            Dim da2 As New SqlDataAdapter(sSQL, Globals.sConnectionString_edoka)
            da2.SelectCommand.CommandTimeout = Globals.Params.SqlTimeout
            Dim pTable As DataTable
            Dim neu As Boolean
            ' Status "7" with an empty or already past ablaufDatum counts as closed.
            If hlp_Check_Saldierung(XmlHelper.GetItemValueByTagName(doc, "ablaufDatum"), XmlHelper.GetItemValueByTagName(doc, "status")) Then

                'Partner saldieren
                Dim conn As New SqlClient.SqlConnection
                Try
                    Dim cmd As New SqlClient.SqlCommand

                    cmd.CommandText = "dbo.sp_saldierter_partner"
                    cmd.CommandTimeout = Globals.Params.SqlTimeout
                    ' The partner number goes in as an Int input parameter.
                    cmd.Parameters.Add(New System.Data.SqlClient.SqlParameter("@nrpar00", System.Data.SqlDbType.Int, 36, System.Data.ParameterDirection.Input, True, CType(10, Byte), CType(0, Byte), "", System.Data.DataRowVersion.Proposed, partnernr))

                    cmd.CommandType = System.Data.CommandType.StoredProcedure

                    'Connection
                    conn.ConnectionString = Globals.sConnectionString_edoka
                    conn.Open()
                    cmd.Connection = conn


                    cmd.ExecuteNonQuery()
                    conn.Close()
                    cmd.Dispose()
                    conn.Dispose()

                    ' Makes the success log read "... Saldierung erfolgreich".
                    sAction = " Saldierung"
                    Globals.m_log.log("EDKB04: Partner : " & partnernr.ToString & sAction & " erfolgreich", 1)

                Catch ex As Exception
                    Globals.m_log.log("EDKB04: Partner-Saldierung error (sp_saldierter_partner): PNR=" & partnernr.ToString & ", Msg:" & Err.Description, 3)
                    rc = False
                    conn.Dispose()
                    ' The GoTo leaves the Try with rc False and skips the whole row update.
                    GoTo SaldierungEndde
                End Try

                rc = True

                ' Jumps past the normal update path to the shared Return at SaldierungEndde.
                GoTo SaldierungEndde

            End If


            ' SELECT * supplies the full column set. The SqlCommandBuilder below derives the
            ' insert or update from it.
            da2.Fill(ds2, "partner")
            pTable = ds2.Tables(0)
            ' No row means a new partner. A detached NewRow is filled and only added to the table
            ' near the end (If neu), so the builder issues an insert.
            If ds2.Tables(0).Rows.Count < 1 Then
                neu = True
                sAction = " insert"
                drRow = pTable.NewRow
            Else
                neu = False
                sAction = " update"
                drRow = ds2.Tables(0).Rows(0)
            End If

            'Werte für diesen Partner
            If XmlHelper.GetItemValueByTagName(doc, "kundenSegment") = "WEBP" Then
                ' WEBP is the only kundenSegment that is copied into IDMSG00.
                drRow("IDMSG00") = XmlHelper.GetItemValueByTagName(doc, "kundenSegment")
                drRow("bkpar00") = XmlHelper.GetItemValueByTagName(doc, "vorname") & " " & XmlHelper.GetItemValueByTagName(doc, "name")
            End If

            drRow("nrpar00") = partnernr
            drRow("validto") = System.DBNull.Value
            ' An empty or impossible expiry date leaves validto empty.
            Dim validto As String = hlp_Transformdate(XmlHelper.GetItemValueByTagName(doc, "ablaufDatum"))
            If validto <> "" Then drRow("validto") = validto

            drRow("saldiert") = hlp_Check_Saldierung(XmlHelper.GetItemValueByTagName(doc, "ablaufDatum"), XmlHelper.GetItemValueByTagName(doc, "status"))
            drRow("cdvsa00") = 0
            drRow("azepl00") = 1
            ' Example: partner 4711 gives nrparad "004711". The prefix is always two zeros,
            ' whatever the length of the number.
            drRow("nrparad") = "00" & partnernr.ToString
            ' The fourteen TXADZ columns are set to empty strings on every insert and update.
            drRow("TXADZ012") = ""
            drRow("TXADZ022") = ""
            drRow("TXADZ032") = ""
            drRow("TXADZ042") = ""
            drRow("TXADZ052") = ""
            drRow("TXADZ062") = ""
            drRow("TXADZ072") = ""
            drRow("TXADZ011") = ""
            drRow("TXADZ021") = ""
            drRow("TXADZ031") = ""
            drRow("TXADZ041") = ""
            drRow("TXADZ051") = ""
            drRow("TXADZ061") = ""
            drRow("TXADZ071") = ""

            ' Format "1" gives the current time as year-month-day-hour.minute.second followed by
            ' ".000000", with each part zero-padded.
            drRow("TSMUT00") = hlp_MutDatum("1")
            drRow("VDMUTER") = Globals.Params.CDMuter

            ' A supplied betreuerId wins. Otherwise an existing numeric nrbeu01 is kept, and a
            ' non-numeric value falls back to Globals.Params.DefaultBetreuerID.
            If XmlHelper.GetItemValueByTagName(doc, "betreuerId") <> "" Then
                drRow("nrbeu01") = XmlHelper.GetItemValueByTagName(doc, "betreuerId")
            Else
                ' For a new row nrbeu01 is DBNull, so a new partner without betreuerId always gets
                ' the default.
                If Not IsNumeric(drRow("nrbeu01")) Then drRow("nrbeu01") = Globals.Params.DefaultBetreuerID

            End If


            Dim bbezeichnung As String

            bbezeichnung = XmlHelper.GetItemValueByTagName(doc, "kurzName")
            bbezeichnung = ""
            ' NAT maps to "N", JUR to "J", and anything else to "U". Only NAT sets a separate
            ' domicile (nrdom00) and the birth date; the other branches store domizilCode as
            ' nrnat01. With bbezeichnung empty at this point, each branch builds bkpar00 from
            ' vorname, a space and name, and copies it into kurzname_stamm.
            Select Case Partner_Art
                Case "NAT"
                    drRow("cdpaw00") = "N"
                    drRow("nrnat01") = hlp_TransformLand(XmlHelper.GetItemValueByTagName(doc, "nationalitaet"))
                    drRow("nrdom00") = hlp_TransformLand(XmlHelper.GetItemValueByTagName(doc, "domizilCode")) 'Domizil
                    Dim gebdat As String
                    gebdat = hlp_Transformdate(XmlHelper.GetItemValueByTagName(doc, "geburtsDatum"))
                    ' GebGruendDat keeps its old value when geburtsDatum is empty or not a valid
                    ' date.
                    If gebdat <> "" Then drRow("GebGruendDat") = gebdat
                    If bbezeichnung <> "" Then
                        drRow("bkpar00") = bbezeichnung
                        drRow("Kurzname_Stamm") = XmlHelper.GetItemValueByTagName(doc, "name")
                    Else
                        drRow("bkpar00") = XmlHelper.GetItemValueByTagName(doc, "vorname") & " " & XmlHelper.GetItemValueByTagName(doc, "name")
                        drRow("kurzname_stamm") = drRow("bkpar00")
                    End If
                Case "JUR"
                    drRow("cdpaw00") = "J"
                    drRow("nrnat01") = hlp_TransformLand(XmlHelper.GetItemValueByTagName(doc, "domizilCode"))  'Domizil
                    If bbezeichnung <> "" Then
                        drRow("bkpar00") = bbezeichnung
                        drRow("Kurzname_Stamm") = XmlHelper.GetItemValueByTagName(doc, "name")
                    Else
                        drRow("bkpar00") = XmlHelper.GetItemValueByTagName(doc, "vorname") & " " & XmlHelper.GetItemValueByTagName(doc, "name")
                        drRow("kurzname_stamm") = drRow("bkpar00")
                    End If
                Case Else
                    drRow("cdpaw00") = "U"
                    drRow("nrnat01") = hlp_TransformLand(XmlHelper.GetItemValueByTagName(doc, "domizilCode"))  'Domizil
                    If bbezeichnung <> "" Then
                        drRow("bkpar00") = bbezeichnung
                        drRow("Kurzname_Stamm") = XmlHelper.GetItemValueByTagName(doc, "name")
                    Else
                        drRow("bkpar00") = XmlHelper.GetItemValueByTagName(doc, "vorname") & " " & XmlHelper.GetItemValueByTagName(doc, "name")
                        drRow("kurzname_stamm") = drRow("bkpar00")
                    End If

            End Select


            ' These helpers store DBNull for empty elements, so a missing optional field clears
            ' the stored value instead of keeping it.
            UpdateStringRow("nameFormatiert", drRow, "name_formated")
            UpdateStringRow("steuerIdentAHV", drRow, "steuerIdentAHV")
            UpdateStringRow("zivilstand", drRow, "zivilstand")
            UpdateStringRow("sex", drRow, "geschlecht")
            UpdateStringRow("bvg_versichert", drRow, "bvg_versichert")
            ' A non-numeric id or a date not in yyyyMMdd form throws here. That aborts the method
            ' before the email sync and before the row is saved.
            UpdateIntRow("sectorId", drRow, "sector_id")
            UpdateIntRow("rechtsFormId", drRow, "legal_form_id")
            UpdateIntRow("personRatingId", drRow, "rate_intl_id")
            UpdateDateRow("creditRatingDatum", drRow, "rate_intl_date")

            UpdatePartnerBoersenkotiert(drRow)
            ' Runs before the partner row itself is saved, and on its own connection.
            UpdatePartnerBerechtigteEmail(partnernr)

            ' Only a new row is added now, after all its columns are set. An existing row was
            ' edited in place.
            If neu Then pTable.Rows.Add(drRow)

            'Updaten

            Dim cb As SqlCommandBuilder = New SqlCommandBuilder(da2)
            ' The command builder attached to da2 generates the insert or update from the SELECT *
            ' schema when Update runs.
            da2.Update(ds2, "partner")

            bbezeichnung = ""
            ' Update_BKPAR00 returns the town of the first active linked address. For a new
            ' partner only links stored by earlier messages count, because
            ' Update_Adressbeziehungen runs later.
            bbezeichnung = Update_BKPAR00(CInt(drRow("Nrpar00")))
            If bbezeichnung <> "" Then
                ' Example: bkpar00 "X Y" with town "Z" becomes "X Y, Z", and kurzname_stamm takes
                ' the same text. A second Update writes the change.
                drRow("BKPAR00") = Trim(drRow("BKPAR00")) & ", " & bbezeichnung
                drRow("kurzname_stamm") = drRow("BKPAR00")
                da2.Update(ds2, "partner")
            End If

            da2.Dispose()

            ds2.Clear()

            ' Address links and person relations are synced last. They have no handler of their
            ' own, so their errors reach the catch below and return False after the partner row is
            ' already saved.
            Update_Adressbeziehungen()
            Update_PersonBeziehung()

            Globals.m_log.log("EDKB04: Partner : " & partnernr.ToString & sAction & " erfolgreich", 1)
            rc = True

        Catch ex As Exception
            Globals.m_log.log("EDKB04: DBHandling.Partner, Tabelle partner: " & partnernr.ToString & ex.Message, 3)
            rc = False
        End Try
' Both the closed-partner path and the normal path return rc from here.
SaldierungEndde:

        Return rc
    End Function
    ''' <summary>
    ''' Returns the ORT of the partner's active links joined to Partner_Adresse, taking the row with
    ''' the lowest adresstype. It returns empty text when there is no row or when any error occurs.
    ''' </summary>
    Private Function Update_BKPAR00(ByVal pnr As Integer) As String
        Dim ds2 As DataSet = New DataSet
        Dim adrt As String = ""


        Try
            Dim ssq As String = "SELECT dbo.PartnerAdresse.Partnernr, dbo.Partner_Adresse.ORT FROM dbo.Partner_Adresse INNER JOIN "
            ssq = ssq & "dbo.PartnerAdresse ON dbo.Partner_Adresse.ADDR_OBJ_ID = dbo.PartnerAdresse.ADDR_OBJ_ID "
            ssq = ssq & "WHERE (dbo.PartnerAdresse.Partnernr = " & pnr.ToString & ")"
            ssq = ssq & " and (dbo.PartnerAdresse.aktiv = 1) order by adresstype"
            Dim da2 As New SqlDataAdapter(ssq, Globals.sConnectionString_edoka)
            da2.SelectCommand.CommandTimeout = Globals.Params.SqlTimeout
            da2.Fill(ds2, "Adressen")
            If ds2.Tables(0).Rows.Count > 0 Then
                ' Rows are ordered by adresstype, so Rows(0) holds the lowest type.
                adrt = ds2.Tables(0).Rows(0)("Ort").ToString
            End If

            Return adrt
        Catch
            Return ""
        Finally
            ds2.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Syncs the partner's rows in edoka_etmia0_data with angestelltenArt by switching sarec00
    ''' between 2 and 7. An empty value moves every row at 2 to 7. A non-empty value sets the first
    ''' existing row back to 2, or inserts a new row with fixed defaults when there is none. An
    ''' empty value with no row changes nothing, and the log line then repeats the sAction left by
    ''' Update_Partner.
    ''' </summary>
    Private Function Update_Angestelltenart(ByVal aart As String) As Boolean
        'Angestelltenart updaten
        Dim ds As DataSet = New DataSet
        Dim da As SqlDataAdapter = New SqlDataAdapter("select * from edoka_etmia0_data where nrpar00=" & partnernr.ToString, Globals.sConnectionString_edoka)
        Try
            da.SelectCommand.CommandTimeout = Globals.Params.SqlTimeout
            da.Fill(ds, "Mitarbeiter")
            If aart = "" And ds.Tables(0).Rows.Count > 0 Then 'Löschen notwendig
                For Each ndr As DataRow In ds.Tables(0).Rows
                    ' Only rows at 2 are moved to 7. Rows holding any other value stay unchanged.
                    If ndr("sarec00") = 2 Then
                        ndr("sarec00") = 7
                        ndr("tsmut00") = Now
                    End If
                Next
                sAction = " Update "

            Else
                ' Only the first row is set back to 2, even when several rows exist. The
                ' angestelltenArt text itself is not written to any column.
                If ds.Tables(0).Rows.Count > 0 Then
                    'Mitarbeiterdaten updaten
                    ds.Tables(0).Rows(0)("sarec00") = 2
                    ds.Tables(0).Rows(0)("tsmut00") = Now
                    sAction = " Update "
                Else
                    If aart <> "" Then
                        ' The new row gets fixed values, NRVRN00 9999 and the current time in both
                        ' timestamps.
                        Dim ndr As DataRow = ds.Tables(0).NewRow
                        ndr("NRPAR00") = partnernr
                        ndr("NRVRN00") = 9999
                        ndr("CDIDF00") = "EDKB04"
                        ndr("NRSPA00") = 1
                        ndr("BKMIA00") = "EDKB04"
                        ndr("NRBTI00") = 0
                        ndr("NRTEL00") = ""
                        ndr("NRTFX00") = ""
                        ndr("SABEU00") = "N"
                        ndr("BEEML00") = ""
                        ndr("CDMUTER") = 1
                        ndr("TSMUT00") = Now
                        ndr("DMERF00") = Now
                        ndr("SAREC00") = "2"
                        ds.Tables(0).Rows.Add(ndr)
                        sAction = " Insert "
                    End If

                End If

            End If

            'Updaten
            Dim cb As SqlCommandBuilder = New SqlCommandBuilder(da)
            ' The builder generates the commands from the select. With no changed rows, Update
            ' sends nothing.
            da.Update(ds, "Mitarbeiter")
            Globals.m_log.log("EDKB04: Mitarbeiter : " & partnernr.ToString & sAction & " erfolgreich", 1)
            Return True

        Catch ex As Exception
            Globals.m_log.log("EDKB04: DBHandling.Mitarbeiter, Tabelle etmia0_data: " & partnernr.ToString & ex.Message, 3)
            Return False
        Finally
            ds.Dispose()
            da.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Follows the same pattern as Update_Angestelltenart, but on edoka_ETVIP0_data and driven by
    ''' vipCode. Only "N" moves rows to 7; every other value, including an empty element, keeps or
    ''' creates a row. Example: vipCode "" with no existing row inserts one with NRVIP00 1.
    ''' </summary>
    Private Function Update_VIP(ByVal VIPCode As String) As Boolean
        'VIP updaten
        Dim ds As DataSet = New DataSet
        Dim da As SqlDataAdapter = New SqlDataAdapter("select * from edoka_ETVIP0_data where nrpar00=" & partnernr.ToString, Globals.sConnectionString_edoka)
        Try
            da.SelectCommand.CommandTimeout = Globals.Params.SqlTimeout
            da.Fill(ds, "VIP")
            ' Rows at sarec00 2 move to 7, and their tsmut00 is refreshed.
            If VIPCode = "N" And ds.Tables(0).Rows.Count > 0 Then 'Löschen notwendig
                For Each ndr As DataRow In ds.Tables(0).Rows
                    If ndr("sarec00") = 2 Then
                        ndr("sarec00") = 7
                        ndr("tsmut00") = Now
                    End If
                Next
                sAction = " update "

            Else
                ' When rows exist, only the first is set to 2 with a fresh tsmut00.
                If ds.Tables(0).Rows.Count > 0 Then
                    'VIP-Daten updaten
                    ds.Tables(0).Rows(0)("sarec00") = 2
                    ds.Tables(0).Rows(0)("tsmut00") = Now
                    sAction = " update "
                Else
                    If VIPCode <> "N" Then
                        Dim ndr As DataRow = ds.Tables(0).NewRow
                        ndr("NRPAR00") = partnernr
                        ndr("NRVRN00") = 9999
                        ndr("NRVIP00") = 1
                        ndr("DSMUT00") = Now
                        ndr("SAREC00") = "2"
                        ds.Tables(0).Rows.Add(ndr)
                        sAction = " Insert "
                    End If

                End If

            End If

            'Updaten
            Dim cb As SqlCommandBuilder = New SqlCommandBuilder(da)
            da.Update(ds, "VIP")
            Globals.m_log.log("EDKB04: VIP : " & partnernr.ToString & sAction & " erfolgreich", 1)
            Return True

        Catch ex As Exception
            Globals.m_log.log("EDKB04: DBHandling.Mitarbeiter, Tabelle etvip0_data: " & partnernr.ToString & ex.Message, 3)
            Return False
        Finally
            ds.Dispose()
            da.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Syncs the partneradresse links of partnernr with AddrBeziehung. An XML address matches an
    ''' active link only when both ADDR_OBJ_ID and type agree (D with 1, H with 2, A with 9).
    ''' Matched links get the captured dtNow in mutiert_am, and unmatched XML addresses are inserted
    ''' with that stamp. Every active link left unstamped is then deactivated. Example: the database
    ''' holds links 10/D and 11/H and the XML reports 10/D and 12/A. Link 10 is stamped, 12 is
    ''' inserted as type 9, and 11 is deactivated.
    ''' </summary>
    Function Update_Adressbeziehungen()
        Dim neuAdr As Integer = 0

        'Adressen updaten
        Dim dtNow As DateTime = Now
        Dim blnFound As Boolean = False
        Dim ds As DataSet = New DataSet
        ' Only active links are loaded, so an inactive link is never reactivated; a returning
        ' address becomes a new row.
        Dim da As SqlDataAdapter = New SqlDataAdapter("select * from partneradresse where aktiv=1 and partnernr=" & partnernr.ToString, Globals.sConnectionString_edoka)
        da.SelectCommand.CommandTimeout = Globals.Params.SqlTimeout
        da.Fill(ds, "Adressen")

        'Zuerst die Adressen updaten/einfügen
        For Each dr As DataRow In AddrBeziehung.Rows
            For Each ndr As DataRow In ds.Tables(0).Rows
                ' The flag is reset for each database row, and the loop stops at the first match.
                ' After the loop it therefore tells whether this XML address matched any link.
                blnFound = False
                If ndr("ADDR_Obj_ID") = dr("avqObjId") Then
                    If (ndr("Adresstype") = 1 And dr("Typ") = "D") Then
                        ' Remembers the D address id for the short-name refresh after saving.
                        neuAdr = ndr("Addr_obj_id")
                        ndr("mutiert_am") = dtNow
                        blnFound = True
                        Exit For
                    ElseIf (ndr("Adresstype") = 2 And dr("Typ") = "H") Then
                        ndr("mutiert_am") = dtNow
                        blnFound = True
                        Exit For
                    ElseIf (ndr("Adresstype") = 9 And dr("Typ") = "A") Then 'Elemente für Adressverwaltung
                        ndr("mutiert_am") = dtNow
                        blnFound = True
                        Exit For
                    End If
                End If
            Next

            If blnFound = False Then
                Dim dtDR As DataRow = ds.Tables(0).NewRow
                dtDR("Partnernr") = partnernr
                dtDR("Addr_obj_id") = dr("avqobjid")
                ' Any Typ other than D or H is stored as type 9.
                Select Case dr("Typ")
                    Case "D"
                        dtDR("Adresstype") = 1
                        ' A newly linked D address also triggers the short-name refresh.
                        neuAdr = dtDR("Addr_obj_id")
                    Case "H"
                        dtDR("Adresstype") = 2
                    Case Else
                        dtDR("Adresstype") = 9
                End Select
                dtDR("erstellt_am") = dtNow
                dtDR("mutiert_am") = dtNow
                dtDR("aktiv") = 1
                dtDR("mutierer") = 1
                ds.Tables(0).Rows.Add(dtDR)
            End If
        Next

        'Jetzt die nicht gemeldeten Adressen deaktivieren
        For Each ndr As DataRow In ds.Tables(0).Rows
            ' Rows not stamped in this call, that is links the message no longer lists, are
            ' deactivated rather than deleted. New rows pass this check because they carry dtNow.
            If ndr("mutiert_am") <> dtNow Then
                ndr("aktiv") = 0
                ndr("mutiert_am") = dtNow
                ndr("mutierer") = 1
            End If
        Next

        'Updaten
        Dim cb As SqlCommandBuilder = New SqlCommandBuilder(da)
        ' One Update call writes both the inserts and the updates.
        da.Update(ds, "Adressen")
        da.Dispose()
        ds.Dispose()

        'Kurzname updaten jenach AdressTyp: D: Kurzname unverändert
        '                                   H: Ort ergänzen
        If neuAdr <> 0 Then
            ' neuAdr stays 0 when the message has no D address, so the stored procedure only runs
            ' for a D address.
            Update_Kurzname(neuAdr)
        End If

    End Function

    ''' <summary>
    ''' Writes the Partneremail_data row for AvqObjId, inserting one when none exists. The email
    ''' text always comes from zeile1. erstellt_am and mutiert_am are both set to now on every call.
    ''' ablaufdatum becomes either "" or yyyy-mm-dd via hlp_Convert_Date. Errors, including a
    ''' non-numeric AvqObjId, are logged and give False.
    ''' </summary>
    Function Update_Email()
        Dim intResult As Integer
        Try
            intResult = XmlHelper.GetItemValueByTagName(doc, "AvqObjId")
            Dim ssq As String = "SELECT * FROM Partneremail_data where Addr_Obj_ID = " & intResult.ToString
            Dim newRecord As Boolean
            Dim drRow As DataRow
            Dim ds2 As DataSet = New DataSet
            Dim da2 As New SqlDataAdapter(ssq, Globals.sConnectionString_edoka)
            da2.SelectCommand.CommandTimeout = Globals.Params.SqlTimeout
            da2.Fill(ds2, "Addr")
            If ds2.Tables(0).Rows.Count < 1 Then
                newRecord = True
                sAction = " insert"
                drRow = ds2.Tables(0).NewRow
                drRow("Addr_obj_id") = intResult
            Else
                newRecord = False
                sAction = " update"
                drRow = ds2.Tables(0).Rows(0)
            End If

            drRow("email") = XmlHelper.GetItemValueByTagName(doc, "zeile1")
            drRow("erstellt_am") = Now()
            drRow("erstellt_von") = 1
            drRow("mutiert_am") = Now()
            drRow("mutiert_von") = 1
            drRow("aktiv") = 1
            drRow("ablaufdatum") = ""
            ' An eight-character yyyymmdd value becomes yyyy-mm-dd. A shorter value makes
            ' hlp_Convert_Date return "".
            If XmlHelper.GetItemValueByTagName(doc, "ablaufDatumAdresse") <> "" Then
                Dim strDate As String
                strDate = XmlHelper.GetItemValueByTagName(doc, "ablaufDatumAdresse")
                drRow("ablaufdatum") = hlp_Convert_Date(strDate, 1)
            End If

            If newRecord Then ds2.Tables(0).Rows.Add(drRow)
            Dim cb As SqlCommandBuilder = New SqlCommandBuilder(da2)
            da2.Update(ds2, "Addr")
            da2.Dispose()
            ds2.Clear()
            Globals.m_log.log("EDKB04: E-Mail Adresse Addr_Obj_IDr: " & intResult.ToString & sAction & " erfolgreich", 1)
            Return True
        Catch ex As Exception
            Globals.m_log.log("EDKB04: E-Mail DBHandling.Adresse" & intResult.ToString & " : " & ex.Message, 3)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Syncs partner_rel for partnernr with PersonBeziehung. A bank partner (Partner_Typ "BP") is
    ''' stored in bp_nr with key_to as person_nummer; for any other partner the roles are swapped.
    ''' Only reltyp reg_owner (type 6) and acc_owner_lim (type 2) are matched or inserted.
    ''' Unreported active relations are deactivated, as for addresses. There is no handler here, so
    ''' errors reach the one in Update_Partner.
    ''' </summary>
    Function Update_PersonBeziehung()
        'Personenbeziehungen
        Dim ssq As String
        If Partner_Typ = "BP" Then
            ssq = "Select * from partner_rel where aktiv=1 and bp_nr=" & partnernr.ToString
        Else
            ssq = "Select * from partner_rel where aktiv=1 and person_nummer=" & partnernr.ToString
        End If

        Dim dtNow As DateTime = Now
        Dim blnFound As Boolean = False
        Dim ds As DataSet = New DataSet
        Dim da As SqlDataAdapter = New SqlDataAdapter(ssq, Globals.sConnectionString_edoka)
        da.SelectCommand.CommandTimeout = Globals.Params.SqlTimeout
        da.Fill(ds, "Beziehung")

        'Zuerst die Beziehungen updaten/einfügen
        '.reltyp
        'acc_rel_mgr: Kunde, betreut von / Mandat berechtigt für kongruent 1, reg_owner: inhaber 2
        'inv_advisor: Depotvorstand
        'account_owner: Mandat berechtigt komplex, Kunde, berechtigt für credit_power_of_attorney_owner, Kunde, berechtigt für signatory
        'acc_owner_lim: hat Verfügungsmacht für ist zeichnungsberechtig für
        'legal_rep: hat Unterstützungsstatus für gehört zu Konzern/Tochtergesellschaft / unterstützt durch

        'Personenbeziehungen so aufbauen,
        'ein Bankpartner wird primär auch in P1 angelegt
        'eine Person wird primär auch in P3 angelegt



        '.BP_Person_Rel_Typ
        '1 segin Konto der BP                        acc_owner
        '2 Verfügungsmacht im Konto                  acc_owner_lim
        '3 Inv_advisor , BP ist inv prozess          inv_advisor
        '4 keine Konten, aber Berechtigung über ccbp ccbp
        '5 signatory
        '6 BP hat das Konto an der Depotstelle       reg_owner  als regelstammdaten
        '7 BP gehört zu GPP                          legal_rep  als regelstammdaten


        If Partner_Typ = "BP" Then
            ' For each reported relation, the loop looks for an active row with the same person
            ' number and the mapped type. A match only gets the dtNow stamp; its validity is not
            ' changed.
            For Each dr As DataRow In PersonBeziehung.Rows
                For Each ndr As DataRow In ds.Tables(0).Rows
                    blnFound = False
                    If ndr("Person_Nummer").ToString = dr("key_to").ToString Then
                        If dr("reltyp") = "reg_owner" And ndr("BP_Person_Rel_Typ") = 6 Then
                            ndr("mutiert_am") = dtNow
                            blnFound = True
                            Exit For
                        ElseIf dr("reltyp") = "acc_owner_lim" And ndr("BP_Person_Rel_Typ") = 2 Then
                            ndr("mutiert_am") = dtNow
                            blnFound = True
                            Exit For
                        End If
                    End If
                Next

                ' Other reltyp values neither match nor insert, so existing rows of other types
                ' are deactivated below.
                If blnFound = False And (dr("reltyp") = "reg_owner" Or dr("reltyp") = "acc_owner_lim") Then
                    Dim ndr As DataRow = ds.Tables(0).NewRow
                    ndr("Person_Nummer") = dr("key_to")
                    ndr("Person_Obj_ID") = 0
                    If dr("reltyp") = "reg_owner" Then ndr("BP_Person_Rel_Typ") = 6
                    If dr("reltyp") = "acc_owner_lim" Then ndr("BP_Person_Rel_Typ") = 2
                    If dr("reltyp") = "acc_owner" Then ndr("BP_Person_Rel_Typ") = 1
                    ndr("bp_nr") = partnernr
                    ndr("erstellt_am") = dtNow
                    ndr("mutiert_am") = dtNow
                    ndr("Mutierer") = 1
                    ' An empty end_date becomes the fixed far-off date from hlp_Convert_Date, so
                    ' the relation stays active. An end_date already in the past inserts the row
                    ' as inactive.
                    ndr("Gueltig_bis") = hlp_Convert_Date(dr("end_date"), 1)
                    If ndr("gueltig_bis") < Now Then
                        ndr("Aktiv") = 0
                    Else
                        ndr("aktiv") = 1
                    End If

                    ds.Tables(0).Rows.Add(ndr)
                End If
            Next

            'Jetzt die nicht gemeldeten Beziehungen deaktivieren
            For Each ndr As DataRow In ds.Tables(0).Rows
                ' Stamped rows and new rows carry dtNow and stay active. Every other loaded row is
                ' set inactive, including rows of other relation types.
                If ndr("mutiert_am") <> dtNow Then
                    ndr("aktiv") = 0
                    ndr("mutiert_am") = dtNow
                    ndr("mutierer") = 1
                End If
            Next


            'Updaten
            Dim cb As SqlCommandBuilder = New SqlCommandBuilder(da)
            da.Update(ds, "Beziehung")
            da.Dispose()
            ds.Dispose()

        Else  'Bei einer Person wird nur die P3 geliefert die P1 wird erzeugt
            For Each dr As DataRow In PersonBeziehung.Rows
                For Each ndr As DataRow In ds.Tables(0).Rows
                    blnFound = False
                    ' Here the partner is the person, so the match compares bp_nr with key_to.
                    If ndr("BP_Nr").ToString = dr("key_to").ToString Then
                        If dr("reltyp") = "reg_owner" And ndr("BP_Person_Rel_Typ") = 6 Then
                            ndr("mutiert_am") = dtNow
                            blnFound = True
                            Exit For
                        ElseIf dr("reltyp") = "acc_owner_lim" And ndr("BP_Person_Rel_Typ") = 2 Then
                            blnFound = True
                            ndr("mutiert_am") = dtNow
                            Exit For
                        End If
                    End If
                Next

                If blnFound = False And (dr("reltyp") = "reg_owner" Or dr("reltyp") = "acc_owner_lim") Then
                    Dim ndr As DataRow = ds.Tables(0).NewRow
                    ' This partner is stored as the person and key_to as the bank partner, the
                    ' reverse of the BP branch.
                    ndr("Person_Nummer") = partnernr
                    ndr("Person_Obj_ID") = 0
                    If dr("reltyp") = "reg_owner" Then ndr("BP_Person_Rel_Typ") = 6
                    If dr("reltyp") = "acc_owner_lim" Then ndr("BP_Person_Rel_Typ") = 2
                    If dr("reltyp") = "acc_owner" Then ndr("BP_Person_Rel_Typ") = 1
                    ndr("bp_nr") = dr("key_to")
                    ndr("erstellt_am") = dtNow
                    ndr("mutiert_am") = dtNow
                    ndr("Mutierer") = 1
                    ndr("Gueltig_bis") = hlp_Convert_Date(dr("end_date"), 1)
                    If ndr("gueltig_bis") < Now Then
                        ndr("Aktiv") = 0
                    Else
                        ndr("aktiv") = 1
                    End If

                    ds.Tables(0).Rows.Add(ndr)
                End If
            Next

            'Jetzt die nicht gemeldeten Beziehungen deaktivieren
            For Each ndr As DataRow In ds.Tables(0).Rows
                If ndr("mutiert_am") <> dtNow Then
                    ndr("aktiv") = 0
                    ndr("mutiert_am") = dtNow
                    ndr("mutierer") = 1
                End If
            Next


            'Updaten
            Dim cb As SqlCommandBuilder = New SqlCommandBuilder(da)
            da.Update(ds, "Beziehung")
            da.Dispose()
            ds.Dispose()
        End If

    End Function

    ''' <summary>
    ''' Writes the Partner_Adresse row for AvqObjId from the message's address elements, inserting
    ''' one when none exists. Most columns take the element text as is, so an empty element stores
    ''' an empty string; only co goes through UpdateStringRow and becomes DBNull. After saving,
    ''' sp_edkb04_update_kurzname refreshes the short names tied to this address. Errors are logged
    ''' and give False.
    ''' </summary>
    Function update_Adresse()
        Dim intResult As Integer
        Try
            intResult = XmlHelper.GetItemValueByTagName(doc, "AvqObjId")
            Dim ssq As String = "SELECT * FROM Partner_Adresse where Addr_Obj_ID = " & intResult.ToString
            Dim newRecord As Boolean
            Dim drRow As DataRow
            Dim ds2 As DataSet = New DataSet
            Dim da2 As New SqlDataAdapter(ssq, Globals.sConnectionString_edoka)
            da2.SelectCommand.CommandTimeout = Globals.Params.SqlTimeout
            da2.Fill(ds2, "Addr")
            If ds2.Tables(0).Rows.Count < 1 Then
                newRecord = True
                sAction = " insert"
                drRow = ds2.Tables(0).NewRow
                drRow("Addr_obj_id") = intResult
            Else
                newRecord = False
                sAction = " update"
                drRow = ds2.Tables(0).Rows(0)
            End If


            drRow("Zeile1") = XmlHelper.GetItemValueByTagName(doc, "zeile1")
            drRow("Zeile2") = XmlHelper.GetItemValueByTagName(doc, "zeile2")
            drRow("Zeile3") = XmlHelper.GetItemValueByTagName(doc, "zeile3")
            drRow("Zeile4") = XmlHelper.GetItemValueByTagName(doc, "zeile4")
            drRow("Zeile5") = XmlHelper.GetItemValueByTagName(doc, "zeile5")
            drRow("Zeile6") = XmlHelper.GetItemValueByTagName(doc, "zeile6")
            drRow("Zeile7") = XmlHelper.GetItemValueByTagName(doc, "zeile7")
            drRow("Titel_Vorgestellt") = XmlHelper.GetItemValueByTagName(doc, "titelVorgestellt")
            drRow("Vorname_1") = XmlHelper.GetItemValueByTagName(doc, "vorname1")
            drRow("Vorname_2") = XmlHelper.GetItemValueByTagName(doc, "vorname2")
            drRow("Vorname_3") = XmlHelper.GetItemValueByTagName(doc, "vorname3")
            drRow("Vorname_4") = XmlHelper.GetItemValueByTagName(doc, "vorname4")
            drRow("Nachname") = XmlHelper.GetItemValueByTagName(doc, "nachname")
            drRow("Firma") = XmlHelper.GetItemValueByTagName(doc, "firma")
            drRow("namenzusatz") = XmlHelper.GetItemValueByTagName(doc, "namenZusatz")
            drRow("ortzusatz") = XmlHelper.GetItemValueByTagName(doc, "ortZusatz")
            UpdateStringRow("co", drRow, "co")
            drRow("Weiler") = XmlHelper.GetItemValueByTagName(doc, "weiler")
            drRow("strasse") = XmlHelper.GetItemValueByTagName(doc, "strasse")
            drRow("hausnr") = XmlHelper.GetItemValueByTagName(doc, "hausNr")
            ' briefanrede1code is always cleared.
            drRow("briefanrede1code") = ""
            drRow("briefanrede1") = XmlHelper.GetItemValueByTagName(doc, "briefanrede1")
            drRow("briefanrede2zeile1") = XmlHelper.GetItemValueByTagName(doc, "briefanrede2Zeile1")
            drRow("briefanrede2zeile2") = XmlHelper.GetItemValueByTagName(doc, "briefanrede2Zeile2")
            drRow("plz") = XmlHelper.GetItemValueByTagName(doc, "plz")
            drRow("Ort") = XmlHelper.GetItemValueByTagName(doc, "ort")
            ' Each country value costs one stored-procedure call, and a failing call gives "756".
            drRow("Land") = hlp_TransformLand(XmlHelper.GetItemValueByTagName(doc, "land"))
            drRow("Laendercode") = hlp_TransformLand(XmlHelper.GetItemValueByTagName(doc, "laenderCode"))
            drRow("banklagernd") = XmlHelper.GetItemValueByTagName(doc, "banklagernd")
            drRow("versandart") = XmlHelper.GetItemValueByTagName(doc, "versandart")
            ' Example: "Sehr geehrte Frau X" is stored in beban01 as "Frau X".
            drRow("beban01") = hlp_transform_Briefanrede(XmlHelper.GetItemValueByTagName(doc, "briefanrede2Zeile1"))
            drRow("beban02") = XmlHelper.GetItemValueByTagName(doc, "briefanrede2Zeile2")


            drRow("ablaufdatum") = ""
            If XmlHelper.GetItemValueByTagName(doc, "ablaufDatumAdresse") <> "" Then
                Dim strDate As String
                strDate = XmlHelper.GetItemValueByTagName(doc, "ablaufDatumAdresse")
                drRow("ablaufdatum") = hlp_Convert_Date(strDate, 1)
            End If

            If newRecord Then ds2.Tables(0).Rows.Add(drRow)
            Dim cb As SqlCommandBuilder = New SqlCommandBuilder(da2)
            da2.Update(ds2, "Addr")
            da2.Dispose()
            ds2.Clear()

            'Kurzname wird aufgrund von Code in DB abgehandelt
            Update_Kurzname(intResult)


            Globals.m_log.log("EDKB04: Adresse Addr_Obj_IDr: " & intResult.ToString & sAction & " erfolgreich", 1)
            Return True
        Catch ex As Exception
            Globals.m_log.log("EDKB04: DBHandling.Adresse" & intResult.ToString & " : " & ex.Message, 3)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Calls sp_edkb04_update_kurzname for one address id on the shared Globals.conn_edoka
    ''' connection. Failures are only logged, so callers carry on and still report success. Finally
    ''' closes the connection either way.
    ''' </summary>
    Private Sub Update_Kurzname(ByVal addrobjid As Integer)
        Dim conDBCommand As SqlClient.SqlCommand = New SqlClient.SqlCommand
        Dim sdaDataadapter As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter(conDBCommand)
        conDBCommand.CommandText = "dbo.sp_edkb04_update_kurzname"
        conDBCommand.CommandType = CommandType.StoredProcedure
        conDBCommand.Connection = Globals.conn_edoka.scoDBConnection
        ' The integer id is passed as a VarChar(16) parameter.
        conDBCommand.Parameters.Add(New SqlClient.SqlParameter("@addrobjid", System.Data.SqlDbType.VarChar, 16, System.Data.ParameterDirection.Input, True, CType(10, Byte), CType(0, Byte), "", System.Data.DataRowVersion.Proposed, addrobjid))

        Try
            Globals.conn_edoka.OpenConnection()
            conDBCommand.ExecuteNonQuery()
        Catch ex As Exception
            Globals.m_log.log("EDKB04: Update Kurzname  " & ex.Message & " - Addrobjid: " & addrobjid.ToString, 3)
        Finally
            Globals.conn_edoka.CloseConnection(True)
            conDBCommand.Dispose()
            sdaDataadapter.Dispose()
        End Try
    End Sub
    ''' <summary>
    ''' Inserts or updates a vv row from the message, then syncs its vvadresse links with
    ''' AddrBeziehung. When externeNr is given, its padded form is looked up in NEVVG00; otherwise
    ''' formatierteNr is looked up in NAVVG00. New rows take the next key from hlp_GetNewKey_vv.
    ''' Without externeNr, NEVVG00 is derived from the digits of NAVVG00: "12.345.67" gives
    ''' "1234567", padded to "000001234567". Errors are logged and give False.
    ''' </summary>
    Function update_vv()
        Try
            'vv updaten
            'Den vv suchen in der DB
            '--------------------------------------------------
            Dim sSQL As String
            Dim sKey As String
            ' A present externeNr decides the lookup column and is also stored in NEVVG00 below.
            If XmlHelper.GetItemValueByTagName(doc, "externeNr") <> "" Then
                sSQL = "SELECT * FROM vv WHERE NEVVG00 = @key"
                sKey = hlp_vv_format("NEVVG00", XmlHelper.GetItemValueByTagName(doc, "externeNr"))
            Else
                sSQL = "SELECT * FROM vv WHERE NAVVG00 = @key"
                sKey = XmlHelper.GetItemValueByTagName(doc, "formatierteNr")
            End If
            Dim nR As Integer
            Dim newRecord As Boolean
            Dim drRow As DataRow
            Dim ds3 As DataSet = New DataSet
            Dim da3 As New SqlDataAdapter(sSQL, Globals.sConnectionString_edoka)
            da3.SelectCommand.Parameters.AddWithValue("@key", sKey)
            da3.SelectCommand.CommandTimeout = Globals.Params.SqlTimeout
            da3.Fill(ds3, "VV")
            Dim strNewKeyVV As String
            If ds3.Tables(0).Rows.Count < 1 Then
                newRecord = True
                sAction = " insert"
                drRow = ds3.Tables(0).NewRow
                ' The key is the highest NRVVG00 plus one, or 0 when the table is empty or the
                ' query fails.
                drRow("nrvvg00") = hlp_GetNewKey_vv()
            Else
                newRecord = False
                sAction = " update"
                drRow = ds3.Tables(0).Rows(0)
            End If


            ' validto is cleared first and only set when ablaufDatum is present, so a missing date
            ' removes an old one.
            drRow("validto") = System.DBNull.Value
            If XmlHelper.GetItemValueByTagName(doc, "ablaufDatum") <> "" Then
                drRow("validto") = hlp_Convert_Date(XmlHelper.GetItemValueByTagName(doc, "ablaufDatum"), 1)
            End If

            ' NAVVG00 is cut to 16 characters, and strNewKeyVV keeps it for the log.
            drRow("NAVVG00") = hlp_vv_format("NAVVG00", XmlHelper.GetItemValueByTagName(doc, "formatierteNr"))
            strNewKeyVV = drRow("NAVVG00")

            If XmlHelper.GetItemValueByTagName(doc, "externeNr") = "" Then
                Dim strExternal As String
                strExternal = hlp_TransformVVExtern(drRow("NAVVG00"))
                drRow("NEVVG00") = hlp_vv_format("NEVVG00", strExternal)
            Else
                drRow("NEVVG00") = hlp_vv_format("NEVVG00", XmlHelper.GetItemValueByTagName(doc, "externeNr"))
            End If

            ' A non-numeric or empty produkt stores 0.
            If IsNumeric(XmlHelper.GetItemValueByTagName(doc, "produkt")) Then
                drRow("NRPRD00") = XmlHelper.GetItemValueByTagName(doc, "produkt")
            Else
                drRow("NRPRD00") = 0
            End If

            drRow("BEPRDLG") = XmlHelper.GetItemValueByTagName(doc, "kontoBezeichnung")
            ' status is copied as given. The check below overrides it with 7 when ablaufDatum lies
            ' in the past.
            drRow("SAREC00") = XmlHelper.GetItemValueByTagName(doc, "status")
            If XmlHelper.GetItemValueByTagName(doc, "ablaufDatum") <> "" Then
                ' Example: status 2 with an ablaufDatum before today stores SAREC00 7. A future
                ' date keeps the status from the message.
                If drRow("validto") < Now Then
                    drRow("SAREC00") = 7
                End If
            End If
            drRow("TXRBK00") = hlp_vv_format("TXRBK00", XmlHelper.GetItemValueByTagName(doc, "rubrik"))
            ' Document messages only reach this line with a non-empty partnerNummer, which the
            ' constructor checks. Other types store whatever the element holds.
            drRow("NRPAR00") = XmlHelper.GetItemValueByTagName(doc, "partnerNummer")

            If newRecord Then ds3.Tables(0).Rows.Add(drRow)
            ' Read before Update. For a new row this is the key from hlp_GetNewKey_vv; for an
            ' existing row it is the stored number.
            nR = drRow("nrvvg00") 'Neue Nr aus der DB oder die alte
            Dim cb As SqlCommandBuilder = New SqlCommandBuilder(da3)
            da3.Update(ds3, "VV")
            da3.Dispose()
            ds3.Clear()
            ' Runs after the vv row is saved. Its errors fall into the catch below.
            Update_VVAdressbeziehungen(nR)
            Globals.m_log.log("EDKB04: VV : " & strNewKeyVV.ToString & sAction & " erfolgreich", 1)
            Return True

        Catch ex As Exception
            Globals.m_log.log("EDKB04: DBHandling.VV, Tabelle VV: " & ex.Message, 3)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Cuts values to column lengths: NAVVG00 and NEVVG00 to 16, BEPRDLG to 35, TXRBK00 to 255.
    ''' NEVVG00 is also left-padded with zeros up to 12 characters, e.g. "4711" gives
    ''' "000000004711"; longer values and numbers containing "EBANK." are only cut.
    ''' </summary>
    Function hlp_vv_format(ByVal typ As String, ByVal istring As String) As String
        Dim outstr As String
        Dim intpos As Integer
        outstr = istring
        Select Case typ
            Case "NAVVG00"
                If Len(outstr) > 16 Then
                    outstr = Left(outstr, 16)
                End If
            Case "NEVVG00"
                If Len(outstr) > 16 Then
                    outstr = Left(outstr, 16)
                End If

                ' CompareMethod.Text ignores case, so "ebank." also skips the padding.
                If InStr(outstr, "EBANK.", CompareMethod.Text) = 0 Then
                    intpos = Len(outstr)
                    Do While intpos < 12
                        outstr = "0" & outstr
                        intpos = Len(outstr)
                    Loop
                End If
            Case "BEPRDLG"
                If Len(outstr) > 35 Then outstr = Left(outstr, 35)
            Case "TXRBK00"
                If Len(outstr) > 255 Then outstr = Left(outstr, 255)
        End Select

        Return outstr
    End Function

    ''' <summary>
    ''' Uses the same stamp-and-deactivate sync as Update_Adressbeziehungen, but on vvadresse keyed
    ''' by nrvvg00, with Typ A mapped to address type 4. An empty AddrBeziehung deactivates every
    ''' active link of the vv. Unlike the partner path, no short-name refresh follows.
    ''' </summary>
    Function Update_VVAdressbeziehungen(ByVal nrvvg00 As Integer)
        'Adressen updaten
        '--------------------------------------------------
        Dim dtNow As DateTime = Now
        Dim blnFound As Boolean = False
        Dim ds As DataSet = New DataSet
        ' Only active links of this vv number are loaded and synced.
        Dim da As SqlDataAdapter = New SqlDataAdapter("select * from vvadresse where aktiv=1 and nrvvg00=" & nrvvg00.ToString, Globals.sConnectionString_edoka)
        da.SelectCommand.CommandTimeout = Globals.Params.SqlTimeout
        da.Fill(ds, "Adressen")

        'Zuerst die Adressen updaten/einfügen
        For Each dr As DataRow In AddrBeziehung.Rows
            For Each ndr As DataRow In ds.Tables(0).Rows
                blnFound = False
                If ndr("ADDR_Obj_ID") = dr("avqObjId") Then
                    '4 Zahlungsadressen               '2 HSPost
                    If (ndr("Adresstype") = 4 And dr("Typ") = "A") Then
                        ndr("mutiert_am") = dtNow
                        blnFound = True
                        Exit For
                    ElseIf (ndr("Adresstype") = 2 And dr("Typ") = "H") Then
                        ndr("mutiert_am") = dtNow
                        blnFound = True
                        Exit For
                    ElseIf (ndr("Adresstype") = 1 And dr("Typ") = "D") Then 'P2 
                        ndr("mutiert_am") = dtNow
                        blnFound = True
                        Exit For
                    End If
                End If
            Next

            If blnFound = False Then
                Dim dtDR As DataRow = ds.Tables(0).NewRow
                dtDR("nrvvg00") = nrvvg00
                dtDR("Addr_obj_id") = dr("avqobjid")

                Select Case dr("Typ")
                    Case "D"
                        dtDR("Adresstype") = 1
                    Case "H"
                        dtDR("Adresstype") = 2
                    Case Else
                        ' Every Typ other than D and H is stored as type 4, not only A.
                        dtDR("Adresstype") = 4
                End Select
                dtDR("erstellt_am") = dtNow
                dtDR("mutiert_am") = dtNow
                dtDR("aktiv") = 1
                dtDR("mutierer") = 1
                ds.Tables(0).Rows.Add(dtDR)
            End If
        Next

        'Jetzt die nicht gemeldeten Adressen deaktivieren
        For Each ndr As DataRow In ds.Tables(0).Rows
            ' Links left unstamped by the loop above are deactivated. New rows carry dtNow and
            ' stay active.
            If ndr("mutiert_am") <> dtNow Then
                ndr("aktiv") = 0
                ndr("mutiert_am") = dtNow
                ndr("mutierer") = 1
            End If
        Next

        'Updaten
        Dim cb As SqlCommandBuilder = New SqlCommandBuilder(da)
        da.Update(ds, "Adressen")
        da.Dispose()
        ds.Dispose()

        'Kurzname wird nicht aktualisiert

    End Function

    Function Update_Verfuegungsrechte() As Boolean
        Dim blnresult As Boolean = True
        Try


            Dim CmdNew As SqlCommand

            'Sicherstellen, dass die neuen Verfügungsrechte vorhanden sind
            '--------------------------------------------------------------------------------------------
            Dim dtNow As DateTime = Now
            Dim blnFound As Boolean = False
            Dim dtMe As DataTable = New DataTable
            Try
                CmdNew = New SqlCommand
                Dim daDBAdapter2 As New SqlDataAdapter(CmdNew)

                CmdNew.CommandText = "dbo.sp_get_verfuegungsrechte_pro_partner"
                CmdNew.CommandType = CommandType.StoredProcedure
                CmdNew.Connection = Globals.conn_edoka.scoDBConnection
                ' pnr is passed as a VarChar(255) input.
                CmdNew.Parameters.Add(New System.Data.SqlClient.SqlParameter("@nrpar00", System.Data.SqlDbType.VarChar, 255, System.Data.ParameterDirection.Input, True, CType(10, Byte), CType(0, Byte), "", System.Data.DataRowVersion.Proposed, pnr))


                ' Fill opens the closed connection itself and closes it again afterwards.
                daDBAdapter2.Fill(dtMe)

            Catch ex As Exception
                ' A failed lookup leaves blnresult False, so the whole update loop below is
                ' skipped.
                blnresult = False
            End Try

            'Zuerst die Neuen updaten/einfügen
            If blnresult = True Then
                For Each dr As DataRow In vvr.Rows
                    For Each ndr As DataRow In dtMe.Rows
                        ' The flag is reset for each candidate. The Exit For after a match leaves
                        ' it True for the check below.
                        blnFound = False
                        If dr("avq_auth_extl_ref") = ndr("avq_auth_extl_ref") Then
                            blnFound = True
                            Dim cmd As New SqlCommand
                            cmd.CommandText = "dbo.sp_update_verfuegungsrecht"
                            cmd.CommandType = CommandType.StoredProcedure
                            cmd.Connection = Globals.conn_edoka.scoDBConnection
                            ' OpenConnection sits outside the inner Try. If it throws, the outer
                            ' catch ends the whole method with False.
                            Globals.conn_edoka.OpenConnection()


                            Try
                                cmd.Parameters.Add(New SqlClient.SqlParameter("@avq_auth_extl_ref", System.Data.SqlDbType.VarChar, 255, System.Data.ParameterDirection.Input, True, CType(10, Byte), CType(0, Byte), "", System.Data.DataRowVersion.Proposed, ndr("avq_auth_extl_ref")))
                                cmd.Parameters.Add(New SqlClient.SqlParameter("@Gueltigbis", System.Data.SqlDbType.VarChar, 255, System.Data.ParameterDirection.Input, True, CType(10, Byte), CType(0, Byte), "", System.Data.DataRowVersion.Proposed, dr("end_date")))
                                cmd.Parameters.Add(New SqlClient.SqlParameter("@fnkt", System.Data.SqlDbType.Int, 255, System.Data.ParameterDirection.Input, True, CType(10, Byte), CType(0, Byte), "", System.Data.DataRowVersion.Proposed, 0))
                                cmd.ExecuteNonQuery()

                                ' ndr(1) is the second column of the looked-up row and is used
                                ' only in the log text.
                                Globals.m_log.log("EDKB04: DBHandling.Verfuegungsrecht aktualisiert" & ndr(1).ToString & " erfolgreich ", 1)
                            Catch ex As Exception
                                blnresult = False
                                Globals.m_log.log("EDKB04: DBHandling.Verfuegungsrecht aktualisiert" & ndr(1).ToString & " nicht erfolgreich : " & ex.Message, 3)
                            Finally
                                cmd.Dispose()
                                Globals.conn_edoka.CloseConnection(True)
                            End Try
                            Exit For
                        End If
                    Next

                    If blnFound = False Then
                        Dim cmd As New SqlCommand
                        cmd.CommandText = "dbo.sp_update_verfuegungsrecht"
                        cmd.CommandType = CommandType.StoredProcedure
                        cmd.Connection = Globals.conn_edoka.scoDBConnection
                        Globals.conn_edoka.OpenConnection()


                        Try
                            cmd.Parameters.Add(New SqlClient.SqlParameter("@avq_auth_extl_ref", System.Data.SqlDbType.VarChar, 255, System.Data.ParameterDirection.Input, True, CType(10, Byte), CType(0, Byte), "", System.Data.DataRowVersion.Proposed, dr("avq_auth_extl_ref")))
                            ' For a reference not among the partner's current rights, today's date
                            ' is sent as the end date; the log calls this case Delete.
                            cmd.Parameters.Add(New SqlClient.SqlParameter("@Gueltigbis", System.Data.SqlDbType.VarChar, 255, System.Data.ParameterDirection.Input, True, CType(10, Byte), CType(0, Byte), "", System.Data.DataRowVersion.Proposed, Now.ToShortDateString))
                            cmd.Parameters.Add(New SqlClient.SqlParameter("@fnkt", System.Data.SqlDbType.Int, 255, System.Data.ParameterDirection.Input, True, CType(10, Byte), CType(0, Byte), "", System.Data.DataRowVersion.Proposed, 1))
                            cmd.ExecuteNonQuery()

                            Globals.m_log.log("EDKB04: DBHandling.Verfuegungsrecht Delete" & dr(1).ToString & " erfolgreich ", 1)
                        Catch ex As Exception
                            blnresult = False
                            Globals.m_log.log("EDKB04: DBHandling.Verfuegungsrecht Delete" & dr(1).ToString & " nicht erfolgreich : " & ex.Message, 3)
                        Finally
                            cmd.Dispose()
                            Globals.conn_edoka.CloseConnection(True)
                        End Try

                    End If
                Next

            End If

        Catch ex As Exception
            blnresult = False
        End Try

        Return blnresult
    End Function

    ''' <summary>
    ''' Links a document to a power-of-attorney right through sp_update_verfuegungsrecht_dokumentid.
    ''' Every error is logged here, including one while opening the connection, and none is
    ''' thrown to the caller. Returns True once the procedure ran, else nothing (False).
    ''' </summary>
    Function Update_Dokumentreferenz(ByVal Docid As String, ByVal Ref1 As String, ByVal Ref2 As String)

        Try
            Dim cmd As New SqlCommand
            cmd.CommandText = "dbo.sp_update_verfuegungsrecht_dokumentid"
            cmd.CommandType = CommandType.StoredProcedure
            cmd.Connection = Globals.conn_edoka.scoDBConnection
            Globals.conn_edoka.OpenConnection()


            Try
                ' All three values travel as VarChar(255) input parameters.
                cmd.Parameters.Add(New SqlClient.SqlParameter("@Dokumentid", System.Data.SqlDbType.VarChar, 255, System.Data.ParameterDirection.Input, True, CType(10, Byte), CType(0, Byte), "", System.Data.DataRowVersion.Proposed, Docid))
                cmd.Parameters.Add(New SqlClient.SqlParameter("@avq_auth_extl_ref", System.Data.SqlDbType.VarChar, 255, System.Data.ParameterDirection.Input, True, CType(10, Byte), CType(0, Byte), "", System.Data.DataRowVersion.Proposed, Ref1))
                cmd.Parameters.Add(New SqlClient.SqlParameter("@avq_auth_extl_ref1", System.Data.SqlDbType.VarChar, 255, System.Data.ParameterDirection.Input, True, CType(10, Byte), CType(0, Byte), "", System.Data.DataRowVersion.Proposed, Ref2))

                cmd.ExecuteNonQuery()

                Globals.m_log.log("EDKB04: DBHandling.Verfuegungsrecht Update EDOKA-Dokument" & Docid & " " & Ref1 & " " & Ref2 & " erfolgreich ", 1)
                Return True
            Catch ex As Exception
                Globals.m_log.log("EDKB04: DBHandling.Verfuegungsrecht Update EDOKA-Dokument" & Docid & " " & Ref1 & " " & Ref2 & " nicht erfolgreich : " & ex.Message, 3)
            Finally
                cmd.Dispose()
                ' Finally closes the shared connection, including after the Return True above.
                Globals.conn_edoka.CloseConnection(True)
            End Try


        Catch ex As Exception
            Globals.m_log.log("EDKB04: DBHandling.Verfuegungsrecht Update EDOKA-Dokument" & Docid & " nicht erfolgreich : " & ex.Message, 3)
        End Try

    End Function

    ''' <summary>
    ''' Finds the next free vv key: NRVVG00 + 1 of the top row in descending order, so a highest key
    ''' of 1500 gives 1501. Any error gives 0, including an empty table, where Rows(0) does not
    ''' exist.
    ''' </summary>
    Private Function hlp_GetNewKey_vv() As Integer
        '   //******************************************************************
        '    // Title        : hlp_GetNewKey
        '    // Description  : zusätzliche NR_VV ermitteln
        '    //******************************************************************

        Dim retnr As Integer = 0
        Dim strselect As String = "SELECT TOP 1 NRVVG00 + 1 AS NewRow FROM vv Order By NRVVG00 DESC"
        Dim conn As SqlConnection = New SqlConnection
        Dim da As SqlDataAdapter = New SqlDataAdapter(strselect, conn)
        Dim ds As DataSet = New DataSet
        Try
            conn.ConnectionString = Globals.sConnectionString_edoka
            conn.Open()
            da.Fill(ds)
            ' The value is converted implicitly from the query result to Integer.
            retnr = ds.Tables(0).Rows(0).Item(0)
        Catch ex As Exception
            retnr = 0
        Finally
            ds = Nothing
            da = Nothing
            conn.Close()
            conn = Nothing
        End Try

        Return retnr
    End Function
    ''' <summary>
    ''' Splits eight characters yyyymmdd into yyyy-mm-dd without checking that the result is a valid
    ''' date; "12345678" gives "1234-56-78". An empty input returns the fixed value below. A shorter
    ''' non-empty input makes Substring throw and returns "". Any fnkt other than 1 falls out of the
    ''' Select and returns Nothing; every caller here passes 1.
    ''' </summary>
    Function hlp_Convert_Date(ByVal iDatum As String, ByVal fnkt As Integer) As String
        ' //******************************************************************
        ' Title        : hlp_Convert_Date
        ' Description  : konvertierung von Datum yyyymmdd nach yyyy-mm-dd
        ' return       : string
        ' //******************************************************************
        Try
            ' Empty maps to the fixed far-off date, so Update_PersonBeziehung treats a missing end
            ' date as open-ended.
            If iDatum = "" Then Return "2712-12-31"
            Select Case fnkt
                Case 1
                    Return iDatum.Substring(0, 4) & "-" & iDatum.Substring(4, 2) & "-" & iDatum.Substring(6, 2)

            End Select
        Catch ex As Exception
            Return ""
        End Try

    End Function
    ''' <summary>
    ''' True only for status "7" with either an empty date or a valid date not after now. Example:
    ''' status "7" with a past ablaufDatum gives True. A future date, an invalid date such as
    ''' "12345678", or any status other than "7" gives False.
    ''' </summary>
    Private Function hlp_Check_Saldierung(ByVal instr As String, ByVal Status As String) As Boolean
        'Datum # "" > #00010101
        Dim strDatum As String
        If Len(instr) = 0 Then
            If Status = "7" Then Return True
        End If

        If Len(instr) <> 0 Then
            strDatum = hlp_Transformdate(instr)
            ' AndAlso keeps CDate from running on text that IsDate rejected.
            If IsDate(strDatum) AndAlso CDate(strDatum) <= Now And Status = "7" Then Return True
            If IsDate(strDatum) AndAlso CDate(strDatum) > Now And Status = "7" Then Return False
        End If
        Return False

    End Function
    ''' <summary>
    ''' Builds the current time as text, zero-padding month, day, hour, minute and second. Format
    ''' "1" is year-month-day-hour.minute.second plus ".000000"; "2" is day.month.year
    ''' hour:minute:second; "3" is day.month.year. Any other format returns an empty string.
    ''' </summary>
    Private Function hlp_MutDatum(ByVal sformat As String) As String
        Dim strDate As String = ""
        Dim intmonth As String = Month(Now)
        If Len(intmonth) = 1 Then intmonth = "0" & intmonth
        Dim intDay As String = Day(Now)
        If Len(intDay) = 1 Then intDay = "0" & intDay
        Dim intHour As String = Hour(Now)
        If Len(intHour) = 1 Then intHour = "0" & intHour
        Dim intMinute As String = Minute(Now)
        If Len(intMinute) = 1 Then intMinute = "0" & intMinute
        Dim intSecond As String = Second(Now)
        If Len(intSecond) = 1 Then intSecond = "0" & intSecond
        Select Case sformat
            Case "1"
                strDate = Year(Now) & "-" & intmonth & "-" & intDay & "-" & intHour & "." & intMinute & "." & intSecond & ".000000"
            Case "2"
                strDate = intDay & "." & intmonth & "." & Year(Now) & " " & intHour & ":" & intMinute & ":" & intSecond
            Case "3"
                strDate = intDay & "." & intmonth & "." & Year(Now)
        End Select
        Return strDate
    End Function
    Function hlp_TransformLand(ByVal inland As String) As String
        ' //******************************************************************
        ' Title        : hlp_TransformLand
        ' Description  : Land im Falle eines Problems durch Ch ersetzen
        ' //******************************************************************

        Dim strLand As String = "756"

        Dim CmdNew As SqlClient.SqlCommand = New SqlClient.SqlCommand
        Dim daDBAdapter3 As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter(CmdNew)
        CmdNew.CommandText = "dbo.sp_edkb04_get_nationalitaet"
        CmdNew.CommandType = CommandType.StoredProcedure
        CmdNew.Connection = Globals.conn_edoka.scoDBConnection
        CmdNew.Parameters.Add(New SqlClient.SqlParameter("@code", System.Data.SqlDbType.VarChar, 16, System.Data.ParameterDirection.Input, True, CType(10, Byte), CType(0, Byte), "", System.Data.DataRowVersion.Proposed, inland))
        CmdNew.Parameters.Add(New SqlClient.SqlParameter("@land", System.Data.SqlDbType.VarChar, 16, System.Data.ParameterDirection.Output, True, CType(10, Byte), CType(0, Byte), "", System.Data.DataRowVersion.Proposed, 0))


        Try
            Globals.conn_edoka.OpenConnection()
            CmdNew.ExecuteNonQuery()
            ' The output parameter can only be read after ExecuteNonQuery has finished.
            strLand = CmdNew.Parameters.Item("@land").Value

            Return strLand
        Catch ex As Exception
            Globals.m_log.log("EDKB04: Fehler TransformLand " & ex.Message & " - Code: " & inland, 3)
            Return "756"
        Finally
            Globals.conn_edoka.CloseConnection(True)
            CmdNew.Dispose()
            daDBAdapter3.Dispose()
        End Try


    End Function
    ''' <summary>
    ''' Turns eight characters yyyymmdd into yyyy-mm-dd and checks the result with CDate. Example:
    ''' "12345678" gives "1234-56-78"; CDate fails, and the text of DBNull, which is empty, is
    ''' returned. An input shorter than eight characters makes Substring throw and also returns "".
    ''' Callers test for "" to skip setting a date.
    ''' </summary>
    Function hlp_Transformdate(ByVal Datum As String) As String
        ' //******************************************************************
        ' Title        : hlp_Transformdate
        ' Description  : Datum yyyymmdd in yyyy-mm-dd umformen
        ' //******************************************************************
        Dim strValue As String
        Try
            strValue = Datum.Substring(0, 4) & "-" & Datum.Substring(4, 2) & "-" & Datum.Substring(6, 2)
            Try
                Dim ndatum As Date = CDate(strValue)
            Catch exx As Exception
                strValue = DBNull.Value.ToString
            End Try
            Return strValue
        Catch exx As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Looks up the first NRBEU01 of the partner in edoka_etbez0 and returns it unless it equals
    ''' "0". In that case, when nothing is found, or when the query fails, it returns
    ''' Globals.Params.DefaultBetreuerID. Each outcome is logged at level 3.
    ''' </summary>
    Private Function hlp_GetBetreuerID_Substitute(ByVal strPnr As String) As String
        Dim strBetreuerID As String = Globals.Params.DefaultBetreuerID
        Dim strselect As String = "SELECT TOP 1 NRBEU01 FROM edoka_etbez0 WHERE nrpar00 = @nrpar00"
        Dim conn As SqlConnection = New SqlConnection
        Dim da As SqlDataAdapter = New SqlDataAdapter(strselect, conn)
        da.SelectCommand.Parameters.AddWithValue("@nrpar00", strPnr)
        Dim ds As DataSet = New DataSet
        Try
            conn.ConnectionString = Globals.sConnectionString_edoka
            conn.Open()
            da.Fill(ds)
            If ds.Tables(0).Rows.Count > 0 Then
                ' A stored "0" counts as no betreuer, and the default is kept.
                If ds.Tables(0).Rows(0).Item(0) <> "0" Then
                    'Betreuer mit NULL in NRBEU01 vorhanden
                    strBetreuerID = ds.Tables(0).Rows(0).Item(0)
                    Globals.m_log.log("EDKB04: Fehler in Partner, keine BetreuerID es wird der vorhandene Betreuer weiterverwendet, PartnerNr: " & strPnr, 3)

                Else
                    'Default-Betreuer einsetzen
                    Globals.m_log.log("EDKB04: Fehler in Partner, keine BetreuerID es wurde der Defaultbetreuer eingesetzt, PartnerNr: " & strPnr, 3)
                End If
            Else
                'Default-Betreuer einsetzen
                Globals.m_log.log("EDKB04: Fehler in Partner, keine BetreuerID es wurde der Defaultbetreuer eingesetzt, PartnerNr: " & strPnr, 3)
            End If
        Catch ex As Exception
            Globals.m_log.log("EDKB04: Fehler in hlp_GetBetreuerID_Substitute, PartnerNr: " & strPnr & ", Error" & ex.Message, 3)
        Finally
            ds = Nothing
            da = Nothing
            conn.Close()
            conn = Nothing
        End Try
        Return strBetreuerID


    End Function

    ''' <summary>
    ''' Keeps only the digits of the input, in their order; "12.345.67" gives "1234567". Letters,
    ''' dots and slashes are dropped, and an empty input gives "".
    ''' </summary>
    Private Function hlp_TransformVVExtern(ByVal instr As String) As String
        ' //******************************************************************
        ' Title        : hlp_TransformVVExtern
        ' Description  : kürzen aus NAVVG00 die / und L00/ Lfd, aber keinBuchstaben
        ' //******************************************************************
        Dim outstr As String = ""
        Dim n As Integer
        n = 1
        'Die Zahlengruppen ohne Punkte übernehmen
        Do While Not n > Len(instr)
            ' Mid returns a one-character string, which is converted to Char for IsDigit.
            If Char.IsDigit(Mid(instr, n, 1)) Then
                outstr = outstr & Mid(instr, n, 1)
            End If
            n = n + 1
        Loop

        Return outstr
    End Function

    ''' <summary>
    ''' Removes the openings "Sehr geehrter " and "Sehr geehrte " wherever they occur. Because of
    ''' its trailing space, "Sehr geehrte " never matches inside "Sehr geehrter ", so the order of
    ''' the two calls does not matter. Example: "Sehr geehrter Herr X" gives "Herr X".
    ''' </summary>
    Private Function hlp_transform_Briefanrede(ByVal Anrede As String) As String
        Dim outstr As String
        outstr = Anrede
        outstr = outstr.Replace("Sehr geehrter ", "")
        outstr = outstr.Replace("Sehr geehrte ", "")
        Return outstr
    End Function


End Class
