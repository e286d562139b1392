''' <summary>Adresse Stammdaten and the contract messages against the database.</summary>
Public Class AddressContractTests
    ''' <summary>
    ''' Builds an Adresse Stammdaten telegram with medium post, zeile1 Frau, land DE and laenderCode
    ''' QQ around the given AvqObjId and place. Any extra elements passed in more, such as a
    ''' salutation or an expiry date, are embedded after laenderCode.
    ''' </summary>
    Private Shared Function Address(id As String, ort As String, ParamArray more As Object()) As String
        Return Telegram("Adresse Stammdaten", <adresse><AvqObjId><%= id %></AvqObjId><medium>post</medium><zeile1>Frau</zeile1>
                                                  <ort><%= ort %></ort><land>DE</land><laenderCode>QQ</laenderCode><%= more %></adresse>)
    End Function

    ''' <summary>
    ''' Two messages for the same AvqObjId must leave one partner_adresse row, because Single throws
    ''' on zero or several rows. The place of that address must also replace the place in the short
    ''' name of the partner linked to it.
    ''' </summary>
    Public Shared Sub AddressIsInsertedThenUpdatedAndRenamesLinkedPartners()
        Dim svc As Service = Service.Db
        ' As Update_Partner leaves them: the place of the D address appended, and an H address.
        Rows("insert into partner (nrpar00, bkpar00) values (@p0, @p1)", 8500, "Carl Test, Aarau")
        ' Partner 8500 gets two links: 8501 with adresstype 1 and 8504 with adresstype 2. A
        ' message for either address can then be checked against the partner's short name.
        Rows("insert into partneradresse (partnernr, addr_obj_id, adresstype, aktiv) values (@p0, @p1, 1, 1), (@p0, @p2, 2, 1)", 8500, 8501, 8504)
        ' Succeeds is true only when the service leaves exactly one debug copy whose suffix is
        ' plain .xml. A failed telegram leaves an .err copy instead.
        Check(svc.Succeeds("a1", Address("8501", "Biel", <briefanrede2Zeile1>Sehr geehrte Frau Test</briefanrede2Zeile1>,
                                         <ablaufDatumAdresse>20301231</ablaufDatumAdresse>)), "first message")
        Dim a As DataRow = Rows("select * from partner_adresse where addr_obj_id = @p0", 8501).Single()
        ' The expected row reads land DE back as 276, the unknown laenderCode QQ as 756, and the
        ' salutation "Sehr geehrte Frau Test" as "Frau Test" in beban01. The expiry date 20301231
        ' reads back as 2030-12-31.
        Equal("Frau|Biel|276|756|Frau Test|2030-12-31", String.Join("|", a("zeile1"), a("ort"), a("land"), a("laendercode"), a("beban01"), a("ablaufdatum")), "address")
        ' The part after the comma is replaced with the new place: "Carl Test, Aarau" becomes
        ' "Carl Test, Biel".
        Equal("Carl Test, Biel", Scalar("select kurzname_stamm from partner where nrpar00 = @p0", 8500), "short name")

        Check(svc.Succeeds("a2", Address("8501", "Olten")), "second message")
        a = Rows("select * from partner_adresse where addr_obj_id = @p0", 8501).Single()
        ' The second message has no ablaufDatumAdresse, so the expiry date must come back empty.
        ' VB's & turns a DBNull into an empty string, so this reads "Olten|".
        Equal("Olten|", a("ort") & "|" & a("ablaufdatum"), "updated address")
        Equal("Carl Test, Olten", Scalar("select kurzname_stamm from partner where nrpar00 = @p0", 8500), "short name")
        Check(svc.Succeeds("a4", Address("8504", "Chur")), "the H address")
        ' Chur must not reach the short name, because 8504 is linked with adresstype 2 rather than
        ' 1.
        Equal("Carl Test, Olten", Scalar("select kurzname_stamm from partner where nrpar00 = @p0", 8500), "the first address names the place")
        Check(Not svc.Succeeds("a3", Address("X8501", "Bern")), "a non-numeric AvqObjId fails")
        ' The count is compared with 0L because Equal uses Object.Equals, and a boxed Integer 0
        ' would not equal a boxed Long.
        Equal(0L, Scalar("select count(*) from partner_adresse where ort = @p0", "Bern"), "nothing written")
    End Sub

    Public Shared Sub EmailAddressIsInsertedThenUpdated()
        For Each mail As String In {"x@y.ch", "z@y.ch"}
            Check(Service.Db.Succeeds("e-" & mail, Telegram("Adresse Stammdaten", <adresse><AvqObjId>8502</AvqObjId><medium>email</medium><zeile1><%= mail %></zeile1></adresse>)), mail)
            ' String.Join over every row for 8502 would show a second row as a second "|" part, so
            ' this proves that the second mail updated the first row instead of adding one.
            Equal(mail & ":1", String.Join("|", Rows("select email, aktiv from partneremail_data where addr_obj_id = @p0", 8502).Select(Function(r) r(0) & ":" & r(1))), "e-mail row")
        Next
        Check(Not Service.Db.Succeeds("e-bad", Telegram("Adresse Stammdaten", <adresse><AvqObjId>X8502</AvqObjId><medium>email</medium><zeile1>q@y.ch</zeile1></adresse>)), "a non-numeric AvqObjId fails")
    End Sub

    ''' <summary>
    ''' Prefixes type to " Stammdaten" and wraps fixed produkt, kontoBezeichnung and rubrik values
    ''' plus the given elements in a vertrag element.
    ''' </summary>
    Private Shared Function Contract(type As String, ParamArray content As Object()) As String
        Return Telegram(type & " Stammdaten", <vertrag><produkt>5</produkt><kontoBezeichnung>Konto</kontoBezeichnung><rubrik>R</rubrik><%= content %></vertrag>)
    End Function

    Public Shared Sub ContractIsInsertedWithTheNextKeyThenFoundAndUpdated()
        Dim svc As Service = Service.Db
        ' A seed row is placed 10 above the current maximum so the expected key is known on a
        ' table of any content. For example, a maximum of 100 gives a seed of 110 and an expected
        ' key of 111.
        Rows("insert into vv (nrvvg00, navvg00) values (@p0, @p1)", CInt(Scalar("select coalesce(max(nrvvg00), 0) from vv")) + 10, "seed")
        Dim expectedKey As Integer = CInt(Scalar("select max(nrvvg00) from vv")) + 1
        Check(svc.Succeeds("k1", Contract("Konto", <externeNr>8601</externeNr>, <formatierteNr>12.345.678.901.234.567</formatierteNr>, <status>1</status>,
            <partnerNummer>8600</partnerNummer>, <ablaufDatum>20200101</ablaufDatum>,
            <adresse><avqObjId>8602</avqObjId><typ>D</typ></adresse>, <adresse><avqObjId>8603</avqObjId><typ>A</typ></adresse>)), "first message")
        ' The external number is left-padded with zeros to 12 characters: 8601 becomes
        ' "000000008601".
        Dim vv As DataRow = Rows("select * from vv where nevvg00 = @p0", "000000008601").Single()
        ' navvg00 keeps only the first 16 characters of the 22-character formatted number. The
        ' expected sarec00 of 7 comes with the past expiry date 20200101; the second message
        ' carries none and expects 1.
        Equal(expectedKey & "|12.345.678.901.2|7|8600", String.Join("|", vv("nrvvg00"), vv("navvg00"), vv("sarec00"), vv("nrpar00")), "new contract")
        ' Address type D is expected as adresstype 1 and A as 4, both active.
        Equal("8602:1:1|8603:4:1", String.Join("|", Rows("select addr_obj_id, adresstype, aktiv from vvadresse where nrvvg00 = @p0 order by addr_obj_id", expectedKey).Select(Function(r) r(0) & ":" & r(1) & ":" & r(2))), "address links")

        Check(svc.Succeeds("k2", Contract("Konto", <externeNr>8601</externeNr>, <formatierteNr>12.345.678.901.234.567</formatierteNr>, <status>1</status>,
            <partnerNummer>8600</partnerNummer>, <adresse><avqObjId>8602</avqObjId><typ>D</typ></adresse>)), "second message")
        vv = Rows("select * from vv where nevvg00 = @p0", "000000008601").Single()
        Equal(expectedKey & "|1|", String.Join("|", vv("nrvvg00"), vv("sarec00"), vv("validto")), "updated contract")
        ' 8603 is missing from the second message, so its link must remain but with aktiv 0.
        Equal("8602:1:1|8603:4:0", String.Join("|", Rows("select addr_obj_id, adresstype, aktiv from vvadresse where nrvvg00 = @p0 order by addr_obj_id", expectedKey).Select(Function(r) r(0) & ":" & r(1) & ":" & r(2))), "unreported link deactivated")

        ' An EBANK number is stored unpadded and found again as it is.
        For Each nr As String In {"C-8630", "C-8631"}
            ' Both messages carry the same EBANK number. The second must find the first row,
            ' stored unpadded, and change its formatted number.
            Check(svc.Succeeds(nr, Contract("Container", <externeNr>EBANK.8630</externeNr>, <formatierteNr><%= nr %></formatierteNr>, <status>1</status>, <partnerNummer>8600</partnerNummer>)), nr)
        Next
        Equal("C-8631", Rows("select navvg00 from vv where nevvg00 = @p0", "EBANK.8630").Single()(0), "one EBANK contract, updated")
    End Sub

    ''' <summary>
    ''' Without externeNr, the second message of a different type must find the row created by the
    ''' first through the formatted number alone.
    ''' </summary>
    Public Shared Sub ContractWithoutExternalNumberIsFoundByFormattedNumber()
        For Each type As String In {"Loan", "Schrankfach"}
            Check(Service.Db.Succeeds(type, Contract(type, <formatierteNr>L-86.10</formatierteNr>, <status>1</status>, <partnerNummer>8610</partnerNummer>)), type)
        Next
        ' The digits of "L-86.10" give 8610, which is padded to "000000008610".
        Equal("000000008610", Rows("select nevvg00 from vv where navvg00 = @p0", "L-86.10").Single()(0), "one contract, its external number from the digits")
    End Sub

    ''' <summary>
    ''' With no partnerNummer, the message still counts as handled without error, but no vv row may
    ''' be written.
    ''' </summary>
    Public Shared Sub DocumentWithoutPartnerIsSkipped()
        Check(Service.Db.Succeeds("doc", Contract("Document", <formatierteNr>DOC-8620</formatierteNr>, <status>1</status>)), "skipped document")
        Equal(0L, Scalar("select count(*) from vv where navvg00 = @p0", "DOC-8620"), "no contract")
    End Sub
End Class
