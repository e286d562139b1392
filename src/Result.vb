' Pairs a message text with a journal entry type; the default constructor gives placeholder text
' and Info.
Imports Common.Common

Public Class Result
    Public Property Text As String
    Public Property Type As JournalEntryType

    Public Sub New()
        Text = "no text set until now"
        Type = JournalEntryType.Info
    End Sub

    Public Sub New(textValue As String, typeValue As JournalEntryType)
        Me.Text = textValue
        Me.Type = typeValue
    End Sub
End Class
