''' <summary>
''' Represents one archive document by its Id and runs its status checks and cancellation through
''' EdokaSqlDb, opening a new EdokaSqlDb on the global edoka connection string for each call. Cancel
''' acts only when IsAbgeschlossen is true and then reports the result of IsAufgehoben; otherwise it
''' returns False without calling CancelDocument.
''' </summary>
Public Class EdokaDokument
    Public Property Id As String

    Public Sub New()
    End Sub

    Public Function Cancel(ByVal message As String) As Boolean
        Dim success As Boolean = False
        If Me.IsAbgeschlossen = True Then
            Dim sqlDb As New EdokaSqlDb(Globals.sConnectionString_edoka)
            sqlDb.CancelDocument(Me.Id, message)
            success = Me.IsAufgehoben
        End If
        Return success
    End Function

    Public Function IsAbgeschlossen() As Boolean
        Dim success As Boolean = False
        Dim sqlDb As New EdokaSqlDb(Globals.sConnectionString_edoka)
        success = sqlDb.IsDokumentAbgeschlossen(Me.Id)
        Return success
    End Function

    Public Function IsAufgehoben() As Boolean
        Dim success As Boolean = False
        Dim sqlDb As New EdokaSqlDb(Globals.sConnectionString_edoka)
        success = sqlDb.IsDokumentAufgehoben(Me.Id)
        Return success
    End Function
End Class
