' Determines which archive documents an LSV contract message refers to, for the partner named in
' the message. ExistingDocuments first matches on the paginator number. If that finds nothing, it
' runs one search per ';'-separated LSV-ID, matching IBAN, LSV-ID, opening date and both
' references together. CanceledDocuments runs ExistingDocuments with the same connection string
' and contract, copies its Results, and cancels a document only on a unique match. Contract must
' be set before Render.
Namespace LsvBe
    ''' <summary>
    ''' Determines the archive documents that an LSV contract message concerns: Render fills Items
    ''' and Results from Contract.
    ''' </summary>
    Public MustInherit Class DocumentsDetermination
        Public Property ConnectionString As String
        Public Property Contract As Xml.XmlDocument
        Public Property Results As New List(Of Result)
        Public Property Items As New List(Of EdokaDokument)

        Public MustOverride Function Render() As Boolean
    End Class

    Public Class CanceledDocuments
        Inherits DocumentsDetermination

        Public Overrides Function Render() As Boolean
            Dim success = False
            Dim existingDocs As New ExistingDocuments
            existingDocs.ConnectionString = Me.ConnectionString
            existingDocs.Contract = Me.Contract
            existingDocs.Render()
            Me.Results.AddRange(existingDocs.Results)

            ' With zero matches or several matches nothing is cancelled, and Render returns False.
            If existingDocs.Items.Count = 1 Then
                For Each document As EdokaDokument In existingDocs.Items
                    success = document.Cancel("EDKB04 hat eine LSV Stammdaten Message von Avaloq erhalten und deshalb das Dokument aufgehoben")
                    If success = True Then
                        Me.Items.Add(document)
                    End If
                Next
            End If


            Return success
        End Function
    End Class

    Public Class ExistingDocuments
        Inherits DocumentsDetermination

        Public Overrides Function Render() As Boolean
            ' Always returns True; the outcome is read from Items.
            Dim success = True
            Dim partnerNr As String = XmlHelper.GetItemValueByTagName(Me.Contract, "partnerNummer")

            ' Without a partnerNummer no search runs and Items stays empty; a value that is not
            ' numeric makes CInt throw.
            If String.IsNullOrEmpty(partnerNr) = False Then
                Dim documentList As DokumentList = New DokumentList(Me.Contract, CInt(partnerNr))
                ' Spaces are stripped from the paginator value before it is matched as
                ' "Paginatornummer;<value>".
                documentList.AddSelektor("pagi_nr", "Paginatornummer", True)

                documentList.Fill()
                For Each documentId As String In documentList.DokumentIds
                    Dim document As New EdokaDokument
                    document.Id = documentId
                    Me.Items.Add(document)
                Next

                If Me.Items.Count = 0 Then
                    Dim lsvIdValue As String = XmlHelper.GetItemValueByTagName(Me.Contract, "lsvId")
                    Dim lsvIdArray() As String = lsvIdValue.Split(";")
                    Dim count As Integer = lsvIdArray.Length
                    If count = 0 Then count = 1
                    ' One pass runs per LSV-ID part, so "A;B" searches first with A and then with
                    ' B. Documents from all passes are appended without merging.
                    For index As Integer = 0 To count - 1
                        ' A fresh list is needed for each pass, because AddSelektor only appends
                        ' selektors.
                        documentList = New DokumentList(Me.Contract, CInt(partnerNr))
                        documentList.AddSelektor("iban", "IBAN")
                        documentList.AddSelektor("lsvId", "LSV-ID", False, index)
                        ' openDate is converted from yyyyMMdd to dd.MM.yyyy so that it matches the
                        ' stored text.
                        documentList.AddSelektor("openDate", "BE_LSV-ID_gueltig_ab", False, , True)
                        documentList.AddSelektor("ref1", "Referenz1")
                        documentList.AddSelektor("ref2", "Referenz2")

                        documentList.Fill()
                        For Each documentId As String In documentList.DokumentIds
                            Dim document As New EdokaDokument
                            document.Id = documentId
                            Me.Items.Add(document)
                        Next
                    Next
                End If
            End If

            Return success
        End Function
    End Class

End Namespace
