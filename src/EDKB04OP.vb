' Runs as a Windows service that takes XML telegrams from two sources: new *.xml files in a
' watched folder, and a message queue read by a one-shot timer that is restarted after each poll.
' Both paths take intakeLock, so only one intake runs at a time, and both go through
' HandleXmlContent. HandleXmlContent splits a payload at each XML declaration, can write debug
' copies, and passes each part to XMLtoObj. XMLtoObj sends messages containing "DokumentTypNr"
' straight into the edk_data table and gives all others to xmlHandling. OnStart must run first,
' because it creates the shared log, loads Params and sets up the watcher, the timer and the
' ErrorStopper.
Imports System.ServiceProcess
Imports System.Configuration.Install
Imports System.Data.SqlClient
Imports System.IO
Imports System.Text
Imports System.Xml
Imports System.Text.RegularExpressions

Imports EDKB04.xmlHandling
Imports EDKB04.Globals
Imports Common.Common
Imports EDKB04.XmlHelper

Public Class EDKB04OP
    Inherits System.ServiceProcess.ServiceBase
    ''' <summary>
    ''' OnStart sets AutoReset to False, so the timer fires once per Start. OnTimedEvent restarts it
    ''' in its Finally, so the next poll begins 2 seconds after the previous poll ends and polls
    ''' never overlap.
    ''' </summary>
    Private WithEvents tmrQueuePolling As New System.Timers.Timer(2000)        ' = 2 Sekunden
    ''' <summary>
    ''' OnStart initialises it with an error count and a number of seconds from Params. Queue errors
    ''' are logged only when its insert() returns True.
    ''' </summary>
    Private myStopper As EDKB04.ErrorStopper
    ''' <summary>
    ''' Watches Params.Watchdir for newly created *.xml files and raises OnFileEvent for each one.
    ''' </summary>
    Private fileWatch As New FileSystemWatcher()
    ' Held by the folder handler and the queue poll, so one intake runs at a time on the shared connection.
    Private intakeLock As New Object
    ''' <summary>
    ''' Holds the last stamp handed out by GetFormatNow, which compares each new stamp against it so
    ''' that two calls never return the same stamp.
    ''' </summary>
    Private lastFormatNow As String = Format(Now, "yyyyMMddHHmmssffff")
    Public Sub New()
        MyBase.New()
        Me.InitializeComponent()
    End Sub

    ' The main entry point for the application.
    <MTAThread()> _
    <System.Diagnostics.DebuggerNonUserCode()> _
    Shared Sub Main()
        ' Runs the service without the service control manager: it calls OnStart directly and then
        ' sleeps forever so the timer and watcher threads keep working. OnStop is never reached
        ' from here.
        Dim service As New EDKB04OP
        service.OnStart(New String() {""})
        Do
            System.Threading.Thread.Sleep(2000)
        Loop
    End Sub

    Protected Overrides Sub OnStart(ByVal args() As String)
        Try
            ''''Programm-Logfile starten
            'Add code here to start your service. Your service will start after this method
            'returns.
            m_logOld = New log
            ' m_log is a shared global used by every other method here, so it has to exist before
            ' the watcher or the timer can raise an event.
            m_log = New LogAdapter

            m_log.start()
            m_log.log("EDKB04: Start", 1)

            'Parameter laden
            Params.Loadparameters()

            m_log.log("EDKB04: Params.WaitForBrake= " & Params.WaitForBrake, 1)

            fileWatch.Path = Params.Watchdir
            fileWatch.IncludeSubdirectories = False
            fileWatch.Filter = "*.xml"
            AddHandler fileWatch.Created, AddressOf OnFileEvent
            ' From here on, each *.xml file created in the folder raises OnFileEvent on a
            ' thread-pool thread.
            fileWatch.EnableRaisingEvents = True

            'Connection initialisieren
            Dim dbverbindung As New DB_Connection

            'Timer vor zeitigem Auslger i.d.R.: 0 min 
            'ABER: es kann hier auch ein alter Long-Lauffer abgefangen worden sein (TimerInterval ca. 900 Sekunden ==> 15 Minuten !)
            tmrQueuePolling.AutoReset = False
            ' A TimerInterval of 0 disables queue polling, so only the folder watcher feeds the
            ' service. A value that CInt cannot convert jumps to the Catch below, so the timer is
            ' not started and myStopper stays Nothing.
            If CInt(Params.TimerInterval) > 0 Then   'Scheduler-Test ist die Anzahl Sekunden = 0
                tmrQueuePolling.Start()
                m_log.log("EDKB04: tmrQueuePolling.Started", 0)
            Else
                tmrQueuePolling.Enabled = False
            End If

            myStopper = New ErrorStopper
            myStopper.init(Params.nb_errors, Params.nb_seconds)

        Catch ex As Exception
            ' Startup errors are not rethrown. They go to Error.txt under appPath and to m_log,
            ' and the service keeps whatever was set up before the failure.
            WriteLog("BMS-Connection / XML: " & ex.Message, appPath & "Error.txt")
            m_log.log(ex.Message, 3)
        End Try
    End Sub


    Protected Overrides Sub OnStop()
        ' Add code here to perform any tear-down necessary to stop your service.
        m_log.log("EDKB04 Stop", 1)
        m_log.ende()
    End Sub

    ''' <summary>
    ''' Appends one timestamped line to the given file, creating the file if needed. Any I/O error
    ''' is swallowed, so the method never throws back into OnStart.
    ''' </summary>
    Private Sub WriteLog(ByVal stext As String, ByVal sPfad As String)
        Try
            Dim fs As New System.IO.FileStream(sPfad, System.IO.FileMode.Append)
            Dim z As New System.IO.StreamWriter(fs)
            z.WriteLine("Fehler: " & Now() & " Text:" & stext)
            z.Close()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Writes xmlstring to DebugDir + name + suffix + ".xml" and returns that path for
    ''' renameFromXmlToErr. The name is filenameBase when one is given, otherwise a fresh
    ''' GetFormatNow stamp; for example, base "orderA" with suffix "split00002" gives
    ''' "orderAsplit00002.xml". AppendText adds to an existing file of the same name. If the write
    ''' fails, the path is still returned.
    ''' </summary>
    Private Function writeDebug(xmlstring As String, Optional filenameSuffix As String = "", Optional filenameBase As String = "") As String
        Dim debugFilename As String = ""
        Try

            Dim filename = GetFormatNow()
            If filenameBase <> "" Then
                filename = filenameBase
            End If
            debugFilename = Params.DebugDir + filename + filenameSuffix + ".xml"
            Dim objFile As System.IO.StreamWriter
            objFile = System.IO.File.AppendText(debugFilename)
            objFile.WriteLine(xmlstring)
            objFile.Close()
        Catch ex As Exception
            m_log.log("EDKB04: Error beim Abspeichern der Debug .xml Daten", 0)
        End Try
        Return debugFilename
    End Function

    ''' <summary>
    ''' Only names ending in lowercase ".xml" are handled: "xsplit00001.xml" is moved to
    ''' "xsplit00001.err". An empty name is skipped, and a failed move, for example onto an existing
    ''' .err file, is only logged.
    ''' </summary>
    Private Sub renameFromXmlToErr(filename As String)
        Try
            If filename.EndsWith(".xml") Then
                filename = filename.Substring(0, filename.Length - 4)
                System.IO.File.Move(filename + ".xml", filename + ".err")
            End If
        Catch ex As Exception
            m_log.log("EDKB04: Error in renameFromXmlToErr()", 0)
        End Try
    End Sub

    ' Timer-Ereignisbehandlung
    Public Sub OnTimedEvent(ByVal source As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles tmrQueuePolling.Elapsed
        ' Holding the lock keeps a poll from running while OnFileEvent is still working through
        ' the folder.
        Try
            m_log.log("EDKB04: OnTimedEvent called", 1)
            ''Ereignisbehandlung von Timer bleibt, MQ-Behandlung darunter

            File.AppendAllText(appPath & "\debug.log", Environment.NewLine & "ReadFromMQ: Start")
            SyncLock intakeLock
                ReadfromMQ()
            End SyncLock
        Catch ex As Exception
            File.AppendAllText(appPath & "\debug.log", Environment.NewLine & "ReadFromMQ: Error: " & ex.Message)
            m_log.log("EDKB04: Exception catched in OnTimedEvent()", 0)
        Finally
            'Restart timer
            File.AppendAllText(appPath & "\debug.log", Environment.NewLine & "ReadFromMQ: Finally")
            ' Because AutoReset is False, this Start is what schedules the next poll. It sits in
            ' Finally so that polling continues even after an exception.
            tmrQueuePolling.Start()
            m_log.log("EDKB04: tmrQueuePolling.Started", 0)
        End Try

    End Sub

    ' for testing:: check if a given message is a message from the Wizard module.
    Function IsKreditantragWizardMessage(Message As String) As Boolean
        ' The text "DokumentTypNr" anywhere in the message counts, whether in a tag, an attribute
        ' or content. With this literal pattern the regex acts as a plain substring search.
        Dim returnValue As Boolean = False
        Dim regexObj As Regex = New Regex("DokumentTypNr")
        Dim matchResults As Match = regexObj.Match(Message)
        If matchResults.Success Then
            returnValue = True
        End If
        Return returnValue
    End Function

    ''' <summary>
    ''' Serializes the document with indentation. The text is read from the StringWriter after
    ''' Flush, so the writer's buffered output is included.
    ''' </summary>
    Private Function GetXmlFromDoc(XmlDoc As XmlDocument) As String
        Dim xmlString As String
        Using strWriter As New StringWriter()
            Using xmlWriter As XmlTextWriter = New XmlTextWriter(strWriter)
                xmlWriter.Formatting = Formatting.Indented
                XmlDoc.WriteTo(xmlWriter)
                xmlWriter.Flush()
                xmlString = strWriter.GetStringBuilder().ToString()
            End Using
        End Using
        Return xmlString
    End Function

    'Inserts a given Message into edk_data table
    Function InsertMessageIntoTableEdkData(Message As String) As Boolean
        Dim doc As New XmlDocument()
        doc.LoadXml(Message)

        ' Expects an action root with an actionId child; without one, nodeAction is Nothing and
        ' the next line throws. The replace matches the exact text, so "<actionId>7</actionId>"
        ' becomes "<actionId>3</actionId>", while a tag with whitespace or attributes is left
        ' unchanged. A CRLF is appended.
        Dim nodeAction As XmlNode = doc.SelectSingleNode("/action/actionId")
        Message = Message.Replace("<actionId>" + nodeAction.InnerText + "</actionId>", "<actionId>3</actionId>") + vbCrLf

        Dim TG As String = XmlHelper.GetItemValueByTagName(doc, "creatorTg")
        ' The creatorTg value is stored in lowercase as TGNummer.
        TG = TG.ToLower()

        Using SqlAdapter As New SqlDataAdapter()

            ' Each insert opens its own connection, which Using closes again. Every row starts
            ' with Status 0.
            Using objConnection As New SqlConnection(sConnectionString_edoka)
                Dim iSQL As String = "insert into edk_data (TGNummer, Status, xmldata) values(@tgNummer, 0, @data)"

                Try
                    objConnection.Open()

                    Using objcommand As New SqlCommand(iSQL, objConnection)
                        SqlAdapter.InsertCommand = objcommand
                        ' The text is stored as ISO-8859-1 bytes, so characters outside Latin-1
                        ' are replaced during encoding.
                        Dim byteMsg As Byte() = System.Text.Encoding.GetEncoding("iso-8859-1").GetBytes(Message)
                        SqlAdapter.InsertCommand.Parameters.AddWithValue("@data", byteMsg)
                        SqlAdapter.InsertCommand.Parameters.AddWithValue("@tgNummer", TG)
                        SqlAdapter.InsertCommand.ExecuteNonQuery()
                    End Using
                    Return True
                Catch ex As Exception
                    ' Database errors are logged and not rethrown; the caller sees False.
                    m_log.log("EDKB04: InsertMessageIntoTableXmlData Error: " + ex.ToString(), 0)
                    Return False
                End Try
            End Using
        End Using
    End Function

    ' called if a file is recognized in the EDKB04/inp folder
    Private Sub OnFileEvent(source As Object, e As FileSystemEventArgs)
        ' Every *.xml file in the folder is processed, not only e.FullPath, so one event may
        ' handle several files and a later event may find the folder empty. A file is deleted only
        ' after HandleXmlContent returns. An exception ends the loop and leaves that file in place
        ' for the next Created event.
        SyncLock intakeLock
            ' archiveFilename is a shared global; it is cleared here and set again in
            ' HandleXmlContent.
            archiveFilename = ""

            Try
                Dim parentFolder As String = Params.Watchdir
                Dim dir As New DirectoryInfo(parentFolder)
                Dim filesXmlFind As FileInfo() = dir.GetFiles("*.xml")

                Dim xmlContent As String
                For Each xmlFile In filesXmlFind
                    Dim streamReadXml As New StreamReader(xmlFile.FullName)
                    xmlContent = streamReadXml.ReadToEnd()
                    streamReadXml.Close()
                    HandleXmlContent(xmlContent, xmlFile.Name)
                    File.Delete(xmlFile.FullName)
                Next

            Catch ex As Exception
                m_log.log("EDKB04: FileWatcher Error: " + ex.Message, 3)
            End Try
        End SyncLock
    End Sub

    ' grants a unique Format string
    Private Function GetFormatNow() As String
        ' The stamp has ten-thousandths of a second. If it equals the previous stamp, the method
        ' sleeps 5 ms and tries again, so consecutive calls return different names. It only
        ' compares against the immediately previous value.
        Dim formatNow As String = Format(Now(), "yyyyMMddHHmmssffff")
        While (formatNow = lastFormatNow)
            System.Threading.Thread.Sleep(5)
            formatNow = Format(Now(), "yyyyMMddHHmmssffff")
        End While
        lastFormatNow = formatNow
        Return formatNow
    End Function

    Private Function GetFilenameIndex(indexCounter As Integer)
        Dim filenameIndex

        Return filenameIndex
    End Function

    'entry point to handle a given xcml string, process every ds.xml part within in enclosing envelope
    Private Sub HandleXmlContent(strXMLContent As String, Optional givenFilename As String = "")
        ' Basisfilename is filled only in DebugMode, so otherwise archiveFilename becomes "". For
        ' example, "Order.XML" with stamp S gives "Order_S".
        Dim Basisfilename As String = ""
        Dim dbg_filename As String = ""
        If Params.DebugMode Then
            If givenFilename <> "" Then
                If givenFilename.ToLower().EndsWith(".xml") Then
                    givenFilename = givenFilename.Substring(0, givenFilename.Length - 4)
                End If
                Basisfilename = givenFilename + "_" + GetFormatNow()
            Else
                Basisfilename = GetFormatNow()
            End If
        End If
        archiveFilename = Basisfilename

        Dim xmlElements As String()

        Dim strXmlrecord As String = "<?xml version="
        ' Splitting removes the declaration text, with a case-insensitive match, and the loop
        ' below adds it back. For example, "<?xml version='1.0'?><a/><?xml version='1.0'?><b/>"
        ' gives "", "'1.0'?><a/>" and "'1.0'?><b/>".
        xmlElements = Split(strXMLContent, strXmlrecord, -1, CompareMethod.Text)

        ' Blank parts are not counted, so a single telegram gets no split suffix. The unsplitted
        ' copy is written whenever WriteUnsplittedFile > 0, even outside DebugMode; with an empty
        ' base name, writeDebug then falls back to a fresh stamp.
        Dim countTelegrams As Integer = 0
        For Each teleString In xmlElements
            If teleString.Trim() <> "" Then
                countTelegrams += 1
            End If
        Next
        Dim indexTelegrams As Integer = 1
        If countTelegrams > 1 Then
            If Params.WriteUnsplittedFile > 0 Then
                writeDebug(strXMLContent, "unsplitted", Basisfilename)
            End If
        Else
            indexTelegrams = 0
        End If


        For Each xmlRecord In xmlElements
            If xmlRecord.Trim() <> "" Then
                Dim strXmlAndRecord As String = strXmlrecord + xmlRecord
                If Params.DebugMode Then
                    Dim debugSuffix = ""
                    If indexTelegrams > 0 Then
                        ' The format pads the index to five digits, so 3 becomes "split00003".
                        debugSuffix = String.Format("split{0,5:D5}", indexTelegrams)
                    End If
                    dbg_filename = writeDebug(strXmlAndRecord, debugSuffix, Basisfilename)
                    indexTelegrams += 1

                End If

                ' A telegram that returns False does not stop the loop, and in DebugMode its debug
                ' copy is renamed to .err. An exception thrown by XMLtoObj does end the loop and
                ' skips the remaining parts.
                If Not XMLtoObj(strXmlAndRecord) Then
                    If Params.DebugMode Then
                        renameFromXmlToErr(dbg_filename)
                    End If
                End If

                ' wait after the processing of a Kreditantrag, because there is the other sub module, that also processes the Kreditantrag
                If Params.WaitForBrake > 0 Then
                    ' Sleeps WaitForBrake milliseconds after every non-blank telegram, whether it
                    ' succeeded or not. The measured pause is logged in ticks of 100 ns, so 1000
                    ' ms is about 10,000,000.
                    Dim dtStart As DateTime = DateTime.Now
                    System.Threading.Thread.Sleep(Params.WaitForBrake)
                    Dim dtStop As DateTime = DateTime.Now
                    Dim elapsedTicks As Long = dtStop.Ticks - dtStart.Ticks
                    m_log.log(String.Format("EDKB04: elapsedTicks = {0}", elapsedTicks), 0)
                End If
            End If

        Next
    End Sub


    'Funktion Verarbeitungs-Timer
    Private Function ReadfromMQ() As Boolean
        ' Each call connects, reads until the queue is drained, then disconnects in the Finally.
        ' The connection settings are written to the static MQEnvironment fields just before
        ' connecting.
        File.AppendAllText(appPath & "\debug.log", Environment.NewLine & "ReadFromMQ: Globals")
        archiveFilename = ""

        File.AppendAllText(appPath & "\debug.log", Environment.NewLine & "ReadFromMQ: Dim")
        Dim qmgr As IBM.WMQ.MQQueueManager = Nothing
        Dim queue As IBM.WMQ.MQQueue = Nothing

        File.AppendAllText(appPath & "\debug.log", Environment.NewLine & "ReadFromMQ: QueueName:" & Params.MQQueueName)
        Dim QueueName As String = Params.MQQueueName
        Dim strText As String
        Dim bolSuccess As Boolean

        Try
            File.AppendAllText(appPath & "\debug.log", Environment.NewLine & "ReadFromMQ: MQEnv: Hostname" & Params.MQHostname)
            IBM.WMQ.MQEnvironment.Hostname = Params.MQHostname

            File.AppendAllText(appPath & "\debug.log", Environment.NewLine & "ReadFromMQ: MQEnv: Port" & Params.MQPort)
            IBM.WMQ.MQEnvironment.Port = CInt(Params.MQPort)

            File.AppendAllText(appPath & "\debug.log", Environment.NewLine & "ReadFromMQ: MQEnv: Channel" & Params.MQChannel)
            IBM.WMQ.MQEnvironment.Channel = Params.MQChannel

            Try
                File.AppendAllText(appPath & "\debug.log", Environment.NewLine & "ReadFromMQ: New MQQueueManager")
                ' Connect or open errors are only logged here, so queue stays Nothing; the Get
                ' below then throws, and the outer Catch of the loop reports it through myStopper.
                qmgr = New IBM.WMQ.MQQueueManager

                File.AppendAllText(appPath & "\debug.log", Environment.NewLine & "ReadFromMQ: AccessQueue")
                queue = qmgr.AccessQueue(QueueName, IBM.WMQ.MQC.MQOO_INPUT_AS_Q_DEF + IBM.WMQ.MQC.MQOO_FAIL_IF_QUIESCING)
            Catch ex As Exception
                File.AppendAllText(appPath & "\debug.log", Environment.NewLine & "ReadFromMQ: Error: " & ex.Message)
                m_log.log("EDKB04: MQ Error: " & ex.Message, 3)
            End Try

        Catch mqex As IBM.WMQ.MQException
            File.AppendAllText(appPath & "\debug.log", Environment.NewLine & "ReadFromMQ: MQExeption: " & mqex.Message)
            m_log.log("EDKB04: Error: " & mqex.Message, 3)
            m_log.log("EDKB04: Errorcode: " & mqex.CompletionCode, 3)
            m_log.log("EDKB04: Reasoncode: " & mqex.ReasonCode, 3)

        End Try


        Try

            File.AppendAllText(appPath & "\debug.log", Environment.NewLine & "ReadFromMQ: Verarbeitung")

            ' Each pass reads one message and passes its text to HandleXmlContent. The loop ends
            ' when the queue is empty after the wait, on any other MQ error, or after one pass
            ' when LoopQueue is "false" in any letter case.
            Dim bolLoopQ As Boolean = True

            While bolLoopQ

                archiveFilename = ""

                Dim msg As IBM.WMQ.MQMessage
                Dim opt As IBM.WMQ.MQGetMessageOptions

                msg = New IBM.WMQ.MQMessage()
                opt = New IBM.WMQ.MQGetMessageOptions()

                Try
                    ' WaitInterval is given in milliseconds. A TimerInterval that is zero,
                    ' negative or not numeric falls back to 15000 ms.
                    If CInt(Params.TimerInterval) > 0 Then
                        opt.WaitInterval = CInt(Params.TimerInterval)
                    Else
                        opt.WaitInterval = 15 * 1000 ' 15 Seconds
                    End If
                Catch ex As Exception
                    opt.WaitInterval = 15 * 1000 ' 15 Seconds
                End Try

                ' Wait for a message up to the wait interval.
                opt.Options = IBM.WMQ.MQC.MQGMO_WAIT

                Try

                    File.AppendAllText(appPath & "\debug.log", Environment.NewLine & "ReadFromMQ: GetQueue:")
                    queue.Get(msg, opt)

                    ' Only messages in string format are read, taking the whole message length.
                    ' Any other format is skipped and the loop goes on to the next message.
                    If msg.Format.CompareTo(IBM.WMQ.MQC.MQFMT_STRING) = 0 Then
                        strText = msg.ReadString(msg.MessageLength)

                        'Execute XMLtoObj - den leeren String entfernen!!!
                        HandleXmlContent(strText, "") ' most probably, a file of fixed size max.64K, with many Telegrammes.., MVS fixed balanced..
                        ' HandleXmlContent returns no status, so True only means that a text
                        ' message was read in the last pass, not that its telegrams were stored.
                        bolSuccess = True
                    Else

                        'IGNORE, wg. RFH2 Messages... daher mehrere Einträge des gleichen Typen zulassen und nicht beenden
                        If myStopper.insert() Then
                            m_log.log("EDKB04: Non-text message", 3)
                        End If
                        bolSuccess = False
                    End If

                Catch MQe As IBM.WMQ.MQException
                    File.AppendAllText(appPath & "\debug.log", Environment.NewLine & "ReadFromMQ: Error GetQueue: " & MQe.Message)
                    ' An empty queue is the normal end of a poll and is logged at a low level, not
                    ' passed to myStopper.
                    If MQe.Reason = IBM.WMQ.MQC.MQRC_NO_MSG_AVAILABLE Then
                        m_log.log("EDKB04: no more messages", 1)
                        bolLoopQ = False
                    Else
                        File.AppendAllText(appPath & "\debug.log", Environment.NewLine & "ReadFromMQ: Error: myStopper")
                        If myStopper.insert() Then
                            m_log.log("EDKB04: MQQueue::Get ended with {0}: " & MQe.Message, 3)
                        End If
                        bolLoopQ = False
                    End If
                    bolSuccess = False
                End Try

                ' raus aus dieser Prozedure, wenn kein Loop mehr
                If Microsoft.VisualBasic.LCase(Params.LoopQueue) = "false" Then
                    bolLoopQ = False
                End If
            End While

        Catch ex As Exception
            File.AppendAllText(appPath & "\debug.log", Environment.NewLine & "ReadFromMQ: Error bei GET: " & ex.Message)
            If myStopper.insert() Then
                m_log.log("EDKB04: Error bei GET: " & ex.Message, 3)
            End If
            bolSuccess = False
        Finally
            ' Each poll connects anew, so the queue is closed and the connection ended here.
            If queue IsNot Nothing Then queue.Close()
            If qmgr IsNot Nothing Then qmgr.Disconnect()
            'Restart timer-- this is now done in  OnTimedEvent, wg. 30-Min-Session()
            If CInt(Params.TimerInterval) > 0 Then 'Scheduler-Test ist die Anzahl Sekunden = 0
            End If
        End Try
        ' The result reflects only the last loop pass, or False after an error outside the Get.
        Return bolSuccess
    End Function


    '' *************************************** XMLtoObj
    Private Function XMLtoObj(strXMLContent As String) As Boolean
        ' Because the wizard test is a substring match, any message that contains that text goes
        ' to edk_data instead of xmlHandling.
        If IsKreditantragWizardMessage(strXMLContent) Then
            ' Wizard messages skip xmlHandling; database errors are logged inside and give False.
            ' Parse errors here are outside the Try and reach the caller.
            Return InsertMessageIntoTableEdkData(strXMLContent)
        Else
            Try
                Dim returnResult As Boolean
                ' The constructor parses and processes the whole telegram, and Result reports
                ' whether that succeeded. Any exception is logged and returns False.
                Dim myXmlHandling As New xmlHandling(strXMLContent)  ' Parsed xml und legt Daten in Objekt ab
                returnResult = myXmlHandling.Result
                myXmlHandling = Nothing
                Return returnResult

            Catch ex As Exception
                m_log.log("EDKB04: Error bei XML->Obj: " & ex.Message, 3)
                Return False
            End Try
        End If
    End Function

End Class
