''' <summary>
''' Collects selector values read from an XML message and finds the documents whose stored info
''' values match all of them. Each AddSelektor call reads and normalizes one tag value, and keeps it
''' only if it is not empty. Fill then queries the edoka database for documents of the partner and
''' document type, and keeps each document id whose info rows cover every kept selektor. The
''' selektor objects are shared, and Fill sets and clears their Filled flags. So all AddSelektor
''' calls must come before Fill, and DokumentIds holds a result only after Fill.
''' </summary>
Public Class DokumentList
    Public Property Selektors() As List(Of DokumentSelektor)
    ''' <summary>
    ''' Keys have the form "DokumentWertInhaltId;Wert", which is the format matched against the
    ''' inhalt column; the values are the same instances held in Selektors.
    ''' </summary>
    Public Property SelektorFromInhalt() As Dictionary(Of String, DokumentSelektor)
    Public Property XmlDocument As Xml.XmlDocument
    Public Property PartnerNr As Integer
    Public Property DokumentIds As List(Of String)

    Public Sub New(ByVal xmlDocument As Xml.XmlDocument, ByVal partnerNr As Integer)
        Me.XmlDocument = xmlDocument
        Me.PartnerNr = partnerNr
        Me.Selektors = New List(Of DokumentSelektor)
    End Sub

    ''' <summary>
    ''' An empty or missing tag value adds no selektor, so that criterion drops out of the match
    ''' instead of blocking it. The steps run in order: remove spaces, then split on ';', then
    ''' convert the date. For example, " 1; 2 ;3" with ignoreSpaces and index 1 gives "2".
    ''' </summary>
    Public Sub AddSelektor(ByVal xmlTagId As String, ByVal dokumentWertInhaltId As String, Optional ByVal ignoreSpaces As Boolean = False, Optional ByVal useValueIndex As Integer = -1, Optional ByVal isDate As Boolean = False)
        Dim xmlTagValue As New DokumentSelektor With {.XmlTagId = xmlTagId, .DokumentWertInhaltId = dokumentWertInhaltId, .Wert = XmlHelper.GetItemValueByTagName(Me.XmlDocument, .XmlTagId)}
        If String.IsNullOrEmpty(xmlTagValue.Wert) = False Then
            If ignoreSpaces Then
                xmlTagValue.Wert = xmlTagValue.Wert.Replace(" ", "")
            End If
            If useValueIndex >= 0 Then
                Dim valueArray() As String = xmlTagValue.Wert.Split(";")
                ' An index past the last part throws IndexOutOfRangeException.
                xmlTagValue.Wert = valueArray(useValueIndex)
            End If
            If isDate = True Then
                xmlTagValue.Wert = Me.GetInhaltDatumFromXmlDatum(xmlTagValue.Wert)
            End If
            Me.Selektors.Add(xmlTagValue)
        End If
    End Sub

    Private Function GetInhaltDatumFromXmlDatum(ByVal wert As String) As String
        Dim dateValue As String = ""
        ' Expects at least eight characters in yyyyMMdd order and returns dd.MM.yyyy; shorter
        ' input throws ArgumentOutOfRangeException.
        dateValue = wert.Substring(6, 2) & "." & wert.Substring(4, 2) & "." & wert.Substring(0, 4)
        Return dateValue
    End Function

    Public Sub Fill()
        ' Results and the inhalt map are rebuilt on every call, while Selektors are kept with
        ' their flags cleared.
        Me.EmptyAllSelektors()
        Me.DokumentIds = New List(Of String)
        Dim sConnectionString As String = Globals.sConnectionString_edoka
        Me.SelektorFromInhalt = New Dictionary(Of String, DokumentSelektor)
        ' Bauen des WHERE-Teils der Query
        Using con As New SqlClient.SqlConnection(sConnectionString)

            Using dtInit As New DataTable, oda As New SqlClient.SqlDataAdapter, cmd As New SqlClient.SqlCommand
                cmd.Connection = con
                Dim sSelektionList As String = ""
                Dim index As Integer = 0

                ' Each selektor gets its own parameter @Inhalt0, @Inhalt1 and so on, and these are
                ' joined with commas for the IN list. The values travel as parameters and are not
                ' spliced into the SQL text.
                For Each xmlTagValue As DokumentSelektor In Me.Selektors
                    Dim sParameterName As String = "@Inhalt" & index.ToString
                    ' Alle WHERE-Teile durch Komma getrennt einsammeln für die IN-Bedingung
                    If sSelektionList.Length > 0 Then
                        sSelektionList &= ","
                    End If
                    sSelektionList &= sParameterName
                    Dim inhalt As String = xmlTagValue.DokumentWertInhaltId & ";" & xmlTagValue.Wert
                    Me.SelektorFromInhalt(inhalt) = xmlTagValue
                    cmd.Parameters.AddWithValue(sParameterName, inhalt)
                    index = index + 1
                Next


                ' With no selektors, no query runs and DokumentIds stays empty.
                If index > 0 Then
                    ' Der WHERE-Teil der Query mit Parametern
                    Dim query = "" &
                        "select d.dokumentid, diw.inhalt from dbo.dokument d " & vbNewLine &
                        "inner join dbo.dokumentinfo_wert diw on d.dokumentid = diw.dokumentid" & vbNewLine &
                        "where d.dokumenttypnr = 1176" & vbNewLine &
                        "and d.nrpar00= {0}" & vbNewLine &
                        "and diw.inhalt in ({1})" & vbNewLine &
                        "order by d.dokumentid, diw.inhalt"
                    ' Only PartnerNr, an Integer, and the generated parameter names are formatted
                    ' into the text.
                    Dim sQuery As String = String.Format(query, PartnerNr, sSelektionList)
                    cmd.CommandText = sQuery
                    oda.SelectCommand = cmd
                    ' Ausführen der Query
                    oda.Fill(dtInit)

                    ' Einsammeln aller eindeutigen Dokumenten-Ids, die alle Anforderungen erfüllen
                    Dim currentDokumentId As String = ""
                    ' Rows arrive sorted by dokumentid, so each document's rows are consecutive. A
                    ' change of id closes the previous group, which is kept only if its rows
                    ' flagged every selektor. For example, with selektors Paginatornummer and
                    ' IBAN, document 7 with both inhalt rows is added, while document 8 with only
                    ' the IBAN row is not.
                    For Each row As DataRow In dtInit.Rows
                        Dim dokumentId As String = row(0)
                        If currentDokumentId = "" Then
                            currentDokumentId = dokumentId
                        End If
                        If currentDokumentId <> dokumentId Then
                            If Me.AllSelektorsFilled = True Then
                                Me.DokumentIds.Add(currentDokumentId)
                            End If
                            ' Flags are cleared before each new group so that matches from one
                            ' document never count for the next.
                            Me.EmptyAllSelektors()
                            currentDokumentId = dokumentId
                        End If
                        If currentDokumentId = dokumentId Then
                            Dim inhalt As String = row(1)
                            Dim xmlTagValue As New DokumentSelektor
                            If Me.SelektorFromInhalt.TryGetValue(inhalt, xmlTagValue) Then
                                ' The dictionary holds the same objects as Selektors, so this flag
                                ' is what AllSelektorsFilled checks.
                                xmlTagValue.Filled = True
                            End If
                        End If
                    Next
                    ' The last group has no following id change to close it, so it is checked
                    ' here.
                    If currentDokumentId <> "" Then
                        If Me.AllSelektorsFilled = True Then
                            Me.DokumentIds.Add(currentDokumentId)
                        End If
                    End If
                End If
            End Using
        End Using
    End Sub

    Private Function AllSelektorsFilled() As Boolean
        Dim allFilled As Boolean = True
        For Each xmlTagValue As DokumentSelektor In Me.Selektors
            If xmlTagValue.Filled = False Then
                allFilled = False
                Exit For
            End If
        Next
        Return allFilled
    End Function

    Private Sub EmptyAllSelektors()
        For Each xmlTagValue As DokumentSelektor In Me.Selektors
            xmlTagValue.Filled = False
        Next
    End Sub

End Class

Public Class DokumentSelektor
    Public Property XmlTagId As String
    Public Property DokumentWertInhaltId As String
    Public Property Wert As String
    ''' <summary>
    ''' Set only by Fill, and only for the document group currently being examined.
    ''' </summary>
    Public Property Filled As Boolean = False

End Class
