''' <summary>
''' Limits how often events may occur within a sliding time window. init must run first, because it
''' sets the limit and period and creates the list that insert uses. Each insert records the current
''' time, drops expired timestamps from the front, and returns False once the number of entries
''' reaches the limit; after init(3, 60), a third insert within 60 seconds returns False.
''' </summary>
Public Class ErrorStopper
    Dim nb_events As Integer
    Dim nb_seconds As Integer
    Dim myStack As ArrayList
#Region "Konstruktor"
    Sub New()
        nb_events = 0
        nb_seconds = 0
    End Sub

#End Region

    Public Function insert() As Boolean
        Dim withinLimit As Boolean = True
        Dim datum As New Date
        datum = Now

        myStack.Add(datum)

        Dim endDate As Date
        Dim count As Integer = myStack.Count
        While count > 0
            endDate = myStack(0)
            If DateAdd(DateInterval.Second, nb_seconds, endDate) < Now Then
                myStack.RemoveAt(0)
            End If
            count = count - 1
        End While

        If Not myStack.Count < nb_events Then
            withinLimit = False
        End If

        Return withinLimit
    End Function

    Public Sub init(ByVal numberOfEvents As Integer, ByVal periodInSeconds As Integer)
        nb_events = numberOfEvents
        nb_seconds = periodInSeconds
        myStack = New ArrayList
    End Sub
End Class
