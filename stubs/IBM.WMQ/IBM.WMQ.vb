' Stand-in for IBM MQ's .NET client (IBM.WMQ, not served): a folder-backed queue manager with the
' members EDKB04 calls. Each queue is a folder named like the queue under the root folder given by
' the environment variable WMQ_ROOT (default /tmp/wmq); each file in it is one message, the oldest
' first. A file ending in .bin is a binary message, any other file a text (MQSTR) message.
Imports System.IO
Imports System.Text
Imports System.Threading

Public NotInheritable Class MQC
    Public Const MQOO_INPUT_AS_Q_DEF As Integer = 1
    Public Const MQOO_FAIL_IF_QUIESCING As Integer = 8192
    Public Const MQGMO_WAIT As Integer = 1
    Public Const MQCC_FAILED As Integer = 2
    Public Const MQRC_NO_MSG_AVAILABLE As Integer = 2033
    Public Const MQRC_UNKNOWN_OBJECT_NAME As Integer = 2085
    Public Const MQFMT_NONE As String = "        "
    Public Const MQFMT_STRING As String = "MQSTR   "
End Class

Public NotInheritable Class MQEnvironment
    Public Shared Hostname As String
    Public Shared Port As Integer
    Public Shared Channel As String
End Class

Public Class MQException
    Inherits Exception
    Public ReadOnly Property CompletionCode As Integer
    Public ReadOnly Property ReasonCode As Integer

    Public Sub New(completionCode As Integer, reasonCode As Integer)
        MyBase.New("MQRC " & reasonCode)
        Me.CompletionCode = completionCode
        Me.ReasonCode = reasonCode
    End Sub

    Public ReadOnly Property Reason As Integer
        Get
            Return ReasonCode
        End Get
    End Property
End Class

Public Class MQGetMessageOptions
    Public Options As Integer
    Public WaitInterval As Integer
End Class

Public Class MQMessage
    Public Format As String = MQC.MQFMT_NONE
    Friend Data As Byte() = New Byte() {}
    Private position As Integer

    Public ReadOnly Property MessageLength As Integer
        Get
            Return Data.Length
        End Get
    End Property

    ''' <summary>Reads up to length characters of the UTF-8 text from the current position.</summary>
    Public Function ReadString(length As Integer) As String
        Dim text As String = Encoding.UTF8.GetString(Data).Substring(position)
        If text.Length > length Then text = text.Substring(0, length)
        position += text.Length
        Return text
    End Function
End Class

Public Class MQQueueManager
    Public Function AccessQueue(queueName As String, openOptions As Integer) As MQQueue
        Dim root As String = If(Environment.GetEnvironmentVariable("WMQ_ROOT"), "/tmp/wmq")
        Dim folder As String = Path.Combine(root, queueName.Trim())
        If Not Directory.Exists(folder) Then Throw New MQException(MQC.MQCC_FAILED, MQC.MQRC_UNKNOWN_OBJECT_NAME)
        Return New MQQueue(folder)
    End Function

    ''' <summary>Ends the connection; a folder holds nothing open between calls.</summary>
    Public Sub Disconnect()
    End Sub
End Class

Public Class MQQueue
    Private ReadOnly folder As String

    Friend Sub New(folder As String)
        Me.folder = folder
    End Sub

    ''' <summary>
    ''' Takes the oldest message off the queue. Under MQGMO_WAIT it waits up to WaitInterval ms for
    ''' one; then, or at once without it, an empty queue throws MQRC_NO_MSG_AVAILABLE.
    ''' </summary>
    Public Sub [Get](message As MQMessage, options As MQGetMessageOptions)
        Dim deadline As DateTime = DateTime.Now
        If (options.Options And MQC.MQGMO_WAIT) <> 0 Then deadline = deadline.AddMilliseconds(options.WaitInterval)
        Do
            Dim files As FileInfo() = New DirectoryInfo(folder).GetFiles()
            Array.Sort(files, Function(a, b) If(a.LastWriteTimeUtc = b.LastWriteTimeUtc, String.CompareOrdinal(a.Name, b.Name), a.LastWriteTimeUtc.CompareTo(b.LastWriteTimeUtc)))
            For Each file As FileInfo In files
                Try
                    message.Data = System.IO.File.ReadAllBytes(file.FullName)
                    file.Delete()
                Catch ex As IOException
                    Continue For
                End Try
                message.Format = If(file.Extension.ToLower() = ".bin", MQC.MQFMT_NONE, MQC.MQFMT_STRING)
                Return
            Next
            If DateTime.Now >= deadline Then Throw New MQException(MQC.MQCC_FAILED, MQC.MQRC_NO_MSG_AVAILABLE)
            Thread.Sleep(100)
        Loop
    End Sub

    ''' <summary>Closes the queue; a folder holds nothing open between calls.</summary>
    Public Sub Close()
    End Sub
End Class
