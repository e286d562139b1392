''' <summary>Verfuegungsrechte, EDK-Dokument Referenz and LSV Stammdaten against the database.</summary>
Public Class RightsLsvTests
    Public Shared Sub ReportedRightsGetTheEndDateOrAreEnded()
        ' Both rights start valid until 2030-01-01 because @p1 is reused, but T2 belongs to
        ' partner 8701, not 8700.
        Rows("insert into verfuegungsrecht (avq_auth_extl_ref, nrpar00, gueltig_bis) values (@p0, 8700, @p1), (@p2, 8701, @p1)", "T1", New DateTime(2030, 1, 1), "T2")
        ' Each call builds a rights message for the given partner key that lists both T1 and T2
        ' with end date 20281231.
        Dim rights As Func(Of String, String) = Function(bpKey) Telegram("Verfuegungsrechte", <v><BpKey><%= bpKey %></BpKey>
            <Verfuegungsrecht><avq_auth_extl_ref>T1</avq_auth_extl_ref><end_date>20281231</end_date></Verfuegungsrecht>
            <Verfuegungsrecht><avq_auth_extl_ref>T2</avq_auth_extl_ref><end_date>20281231</end_date></Verfuegungsrecht></v>)
        Check(Service.Db.Succeeds("v1", rights("8700")), "rights message")
        Equal(New DateTime(2028, 12, 31), Scalar("select gueltig_bis from verfuegungsrecht where avq_auth_extl_ref = @p0", "T1"), "stored right gets the end date")
        ' T2 is in the message for 8700 but stored for 8701, so instead of taking the new end date
        ' it must end today.
        Equal(DateTime.Today, Scalar("select gueltig_bis from verfuegungsrecht where avq_auth_extl_ref = @p0", "T2"), "right not stored for the partner is ended today")
        ' The same message with the key X must not succeed.
        Check(Not Service.Db.Succeeds("v2", rights("X")), "a non-numeric BpKey fails")
    End Sub

    Public Shared Sub DocumentReferenceLinksTheRight()
        Rows("insert into verfuegungsrecht (avq_auth_extl_ref, nrpar00) values (@p0, 8702)", "T3")
        ' formatierteNr T3 selects the right, and objektRef must end up as its document id.
        Check(Service.Db.Succeeds("d1", Telegram("EDK-Dokument Referenz", <r><objektRef>D-8702</objektRef><externeNr>none</externeNr><formatierteNr>T3</formatierteNr></r>)), "reference message")
        Equal("D-8702", Scalar("select dokumentid from verfuegungsrecht where avq_auth_extl_ref = @p0", "T3"), "document id")
    End Sub

    ''' <summary>A closed (-2) LSV document of partner 8800 with these info values.</summary>
    Private Shared Sub ClosedDocument(id As String, ParamArray inhalte As String())
        ' Partner 8800 matches the partnerNummer that Lsv puts into every message.
        Rows("insert into dokument (dokumentid, dokumenttypnr, nrpar00) values (@p0, 1176, 8800)", id)
        ' The only history entry is dated 2020, so any status written while the message is handled
        ' is newer.
        Rows("insert into statushistory (dokumentid, status, erstellt_am) values (@p0, 1, @p1)", id, New DateTime(2020, 1, 1))
        For Each inhalt As String In inhalte
            ' Each value is one key;value pair stored as its own info row.
            Rows("insert into dokumentinfo_wert (dokumentid, inhalt) values (@p0, @p1)", id, inhalt)
        Next
    End Sub

    Private Shared Function Status(id As String) As Object
        ' Reads the status name number of the newest history entry, so a later cancellation
        ' outranks the 2020 entry.
        Return Scalar("select top 1 ds.status_bezeichnungnr from statushistory sh join dokument_status ds on ds.dokument_statusnr = sh.status where sh.dokumentid = @p0 order by sh.erstellt_am desc", id)
    End Function

    Private Shared Function Lsv(ParamArray content As Object()) As String
        Return Telegram("LSV Stammdaten", <lsv><partnerNummer>8800</partnerNummer><%= content %></lsv>)
    End Function

    Public Shared Sub LsvCancelsTheOneMatchingClosedDocument()
        ClosedDocument("L1", "Paginatornummer;88001")
        ClosedDocument("L2", "IBAN;CH8800", "LSV-ID;B", "BE_LSV-ID_gueltig_ab;01.02.2020")
        ' The pagination number 880 01 contains a space, yet it must still match L1's
        ' Paginatornummer 88001.
        Check(Service.Db.Succeeds("l1", Lsv(<pagi_nr>880 01</pagi_nr>)), "by pagination number")
        Equal(-3, Status("L1"), "cancelled")
        ' Pagination 0 matches nothing, so L2 is found by IBAN, by B as one of the values in A;B,
        ' and by openDate 20200201 against 01.02.2020.
        Check(Service.Db.Succeeds("l2", Lsv(<pagi_nr>0</pagi_nr>, <iban>CH8800</iban>, <lsvId>A;B</lsvId>, <openDate>20200201</openDate>)), "by IBAN, LSV-ID and start date")
        Equal(-3, Status("L2"), "cancelled")
    End Sub

    Public Shared Sub LsvWithoutExactlyOneMatchCancelsNothingAndMails()
        ClosedDocument("L3", "Paginatornummer;88003")
        ClosedDocument("L4", "Paginatornummer;88003")
        ' 88009 matches no document and 88003 matches both L3 and L4, so neither yields exactly
        ' one match.
        For Each pagi As String In {"88009", "88003"}
            ' The count is taken again on each pass, so each failure must add exactly one mail.
            Dim mails As Object = Scalar("select count(*) from mail_outbox")
            Dim message As String = Lsv(<pagi_nr><%= pagi %></pagi_nr>)
            Check(Not Service.Db.Succeeds("lsv" & pagi, message), pagi & " fails")
            Equal(CLng(mails) + 1, CLng(Scalar("select count(*) from mail_outbox")), "mail for " & pagi)
            ' The newest mail must carry the failed message itself.
            Equal(message.Trim(), CStr(Scalar("select meldung from mail_outbox order by id desc")).Trim(), "the mail's text")
        Next
        Equal(-2, Status("L3"), "L3 stays closed")
        Equal(-2, Status("L4"), "L4 stays closed")
    End Sub
End Class
