''' <summary>Partner Stammdaten and Kreditantrag wizard messages against the database.</summary>
Public Class PartnerTests
    ''' <summary>
    ''' Builds a Partner Stammdaten telegram for a NAT partner of type BP with fixed name and
    ''' attribute values. It adds one address link 8101 of type D, an open-ended reg_owner relation
    ''' to 8200 and an acc_owner_lim relation to 8201 ending 20991231. Key, first name, e-mail list,
    ''' employee type and VIP code vary, and more appends further elements.
    ''' </summary>
    Private Shared Function Partner(key As String, vorname As String, emails As String, angestelltenArt As String, vipCode As String, ParamArray more As Object()) As String
        Return Telegram("Partner Stammdaten",
            <partner><avqObjKey><%= key %></avqObjKey><typ>BP</typ><art>NAT</art><status>1</status>
                <vorname><%= vorname %></vorname><name>Beispiel</name><nationalitaet>DE</nationalitaet><domizilCode>ZZ</domizilCode>
                <geburtsDatum>19800101</geburtsDatum><is_boeko>y</is_boeko><sectorId>5</sectorId><personRatingId>2</personRatingId>
                <creditRatingDatum>20200131</creditRatingDatum><angestelltenArt><%= angestelltenArt %></angestelltenArt>
                <vipCode><%= vipCode %></vipCode><berechtigteEmailAdressen><%= emails %></berechtigteEmailAdressen>
                <adresse><avqObjId>8101</avqObjId><typ>D</typ></adresse>
                <personbeziehung><key_to>8200</key_to><reltyp>reg_owner</reltyp><end_date></end_date></personbeziehung>
                <personbeziehung><key_to>8201</key_to><reltyp>acc_owner_lim</reltyp><end_date>20991231</end_date></personbeziehung>
                <%= more %>
            </partner>)
    End Function

    Public Shared Sub PartnerIsInsertedThenUpdatedWithItsLists()
        Dim svc As Service = Service.Db
        ' The address row for 8101 is seeded with place Thun so the short name can take the place
        ' from the partner's new address link.
        Rows("insert into partner_adresse (addr_obj_id, ort) values (@p0, @p1)", 8101, "Thun")
        Check(svc.Succeeds("p1", Partner("8100", "Anna", "a@x.ch; A@X.ch ;b@x.ch", "MA", "J")), "first message")
        Dim p As DataRow = Rows("select * from partner where nrpar00 = @p0", 8100).Single()
        Equal("Anna Beispiel", p("bkpar00"), "name")
        ' After the insert, only the short name carries the place; after the update, bkpar00
        ' carries it too.
        Equal("Anna Beispiel, Thun", p("kurzname_stamm"), "short name with the place of the new address link")
        Equal(276, p("nrnat01"), "nationality")
        ' The nationality DE is expected as 276, and the unknown domicile code ZZ as 756.
        Equal(756, p("nrdom00"), "unknown domicile code")
        Equal(New DateTime(1980, 1, 1), p("gebgruenddat"), "birth date")
        ' is_boeko "y" is expected as 1.
        Equal(1, p("boersenkotiert"), "listed")
        Equal(5, p("sector_id"), "sector")
        Equal(New DateTime(2020, 1, 31), p("rate_intl_date"), "rating date")
        Equal("a@x.ch|b@x.ch", String.Join("|", Rows("select email_adresse from partner_berechtigte_email_adresse where partner_nr = @p0 order by id", 8100).Select(Function(r) r(0))), "e-mail list")
        ' Keeping the id shows later whether the sync kept this row or deleted and reinserted it.
        Dim keptId As Object = Scalar("select id from partner_berechtigte_email_adresse where email_adresse = @p0", "b@x.ch")
        ' Employee type MA and VIP code J each yield sarec00 2 in their tables.
        Equal(2, Scalar("select sarec00 from edoka_etmia0_data where nrpar00 = @p0", 8100), "Mitarbeiter row")
        Equal(2, Scalar("select sarec00 from edoka_etvip0_data where nrpar00 = @p0", 8100), "VIP row")

        Check(svc.Succeeds("p2", Partner("8100", "Berta", "B@x.ch;c@x.ch", "", "N")), "second message")
        p = Rows("select * from partner where nrpar00 = @p0", 8100).Single()
        Equal("Berta Beispiel, Thun", p("bkpar00"), "name with the place")
        Equal("Berta Beispiel, Thun", p("kurzname_stamm"), "short name")
        Equal("b@x.ch|c@x.ch", String.Join("|", Rows("select email_adresse from partner_berechtigte_email_adresse where partner_nr = @p0 order by id", 8100).Select(Function(r) r(0))), "synced e-mail list")
        Equal(keptId, Scalar("select id from partner_berechtigte_email_adresse where email_adresse = @p0", "b@x.ch"), "kept address")
        ' An empty employee type and VIP code N end the rows by setting sarec00 to 7 instead of
        ' deleting them.
        Equal(7, Scalar("select sarec00 from edoka_etmia0_data where nrpar00 = @p0", 8100), "Mitarbeiter ended")
        Equal(7, Scalar("select sarec00 from edoka_etvip0_data where nrpar00 = @p0", 8100), "VIP ended")
        Equal("8101:1:1", String.Join("|", Rows("select addr_obj_id, adresstype, aktiv from partneradresse where partnernr = @p0", 8100).Select(Function(r) r(0) & ":" & r(1) & ":" & r(2))), "address link kept")
        ' reg_owner is expected as relation type 6 and acc_owner_lim as 2, each once despite two
        ' messages.
        Equal("8200:6:1|8201:2:1", String.Join("|", Rows("select person_nummer, bp_person_rel_typ, aktiv from partner_rel where bp_nr = @p0 order by person_nummer", 8100).Select(Function(r) r(0) & ":" & r(1) & ":" & r(2))), "relations kept, not copied")
    End Sub

    ''' <summary>
    ''' For a partner of type P, the rows are expected with the roles swapped: person_nummer is the
    ''' partner 8150 and bp_nr is key_to, the reverse of the BP case above.
    ''' </summary>
    Public Shared Sub PersonRelationsAreKeptAndUnreportedOnesDeactivated()
        Dim svc As Service = Service.Db
        Dim person As Func(Of Object, String) = Function(relations) Telegram("Partner Stammdaten",
            <partner><avqObjKey>8150</avqObjKey><typ>P</typ><art>NAT</art><vorname>Paul</vorname><name>Person</name><%= relations %></partner>)
        Dim both As Object = {<personbeziehung><key_to>8151</key_to><reltyp>reg_owner</reltyp><end_date/></personbeziehung>,
                              <personbeziehung><key_to>8152</key_to><reltyp>acc_owner_lim</reltyp><end_date/></personbeziehung>}
        Check(svc.Succeeds("r1", person(both)), "first message")
        ' Sending the same relations again must not add rows.
        Check(svc.Succeeds("r2", person(both)), "same message again")
        Check(svc.Succeeds("r3", person(<personbeziehung><key_to>8151</key_to><reltyp>reg_owner</reltyp><end_date/></personbeziehung>)), "one relation less")
        ' 8152 is left out of the third message, so its row must remain with aktiv 0.
        Equal("8151:6:1|8152:2:0", String.Join("|", Rows("select bp_nr, bp_person_rel_typ, aktiv from partner_rel where person_nummer = @p0 order by bp_nr", 8150).Select(Function(r) r(0) & ":" & r(1) & ":" & r(2))), "relations")
    End Sub

    Public Shared Sub StatusSevenClosesThePartner()
        Rows("insert into partner (nrpar00, bkpar00, saldiert) values (@p0, @p1, 0)", 8160, "Alt")
        ' On a partner that already exists, status 7 must set saldiert and leave the other fields
        ' alone, so the first name Neu is not written.
        Check(Service.Db.Succeeds("s7", Telegram("Partner Stammdaten", <partner><avqObjKey>8160</avqObjKey><status>7</status><vorname>Neu</vorname></partner>)), "closing message")
        Dim p As DataRow = Rows("select saldiert, bkpar00 from partner where nrpar00 = @p0", 8160).Single()
        Equal(1, p("saldiert"), "closed")
        Equal("Alt", p("bkpar00"), "nothing else written")
        ' An impossible expiry date neither closes the partner nor fails the message.
        Check(Service.Db.Succeeds("s7-date", Telegram("Partner Stammdaten", <partner><avqObjKey>8161</avqObjKey><status>7</status><ablaufDatum>20201341</ablaufDatum><vorname>Neu</vorname></partner>)), "impossible date")
        p = Rows("select saldiert, validto from partner where nrpar00 = @p0", 8161).Single()
        ' 8161 did not exist before, so the message inserts it with saldiert 0 and no validto.
        ' VB's & would render a DBNull saldiert as empty rather than 0.
        Equal("0|", p("saldiert") & "|" & p("validto").ToString(), "written, not closed")
    End Sub

    Public Shared Sub NonNumericPartnerKeyWritesNothingAndFails()
        ' The same query is run before and after, so both counts have the same boxed type for
        ' Object.Equals.
        Dim before As Object = Scalar("select count(*) from partner")
        ' The key X1 must fail the message, and neither the partner nor its e-mail list may be
        ' written.
        Check(Not Service.Db.Succeeds("bad", Partner("X1", "Nix", "n@x.ch", "", "N")), "the message fails")
        Equal(before, Scalar("select count(*) from partner"), "partner rows")
        Equal(0L, Scalar("select count(*) from partner_berechtigte_email_adresse where email_adresse = @p0", "n@x.ch"), "e-mail rows")
    End Sub

    Public Shared Sub KreditantragMessageGoesToEdkData()
        ' This message has no ds wrapper or result name; its root is action.
        Dim message As String = "<?xml version=""1.0"" encoding=""utf-8""?><action><actionId>1</actionId><creatorTg>TG9Z</creatorTg><DokumentTypNr>7</DokumentTypNr><t>Zürich</t></action>"
        Equal(".xml", Service.Db.Drop("wizard", message).Single(), "debug copy")
        Dim row As DataRow = Rows("select status, xmldata from edk_data where tgnummer = @p0", "tg9z").Single()
        Equal(0, row("status"), "status")
        ' The stored bytes must decode as ISO-8859-1 to the sent message with actionId 1 replaced
        ' by 3 and CRLF appended. The ü in Zürich therefore has to be stored as a single byte of
        ' that encoding.
        Equal(message.Replace("<actionId>1</actionId>", "<actionId>3</actionId>") & vbCrLf, Text.Encoding.GetEncoding("iso-8859-1").GetString(CType(row("xmldata"), Byte())), "stored message")
    End Sub
End Class
