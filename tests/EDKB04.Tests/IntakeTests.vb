''' <summary>Start, folder intake, queue intake and the error limit; only the drop of several files needs the database.</summary>
Public Class IntakeTests
    ''' <summary>
    ''' This telegram carries only its result name and is expected to be handled without error,
    ''' which yields a plain .xml debug copy.
    ''' </summary>
    Private Shared ReadOnly Mitarbeiter As String = Telegram("Mitarbeiter Stammdaten")
    ''' <summary>
    ''' An unrecognised result name is expected to fail and yield an .err copy.
    ''' </summary>
    Private Shared ReadOnly Unknown As String = Telegram("Unbekannt")

    ''' <summary>
    ''' Folder intake must work in both services. A message placed in the queue folder must be taken
    ''' only by the service whose TimerInterval is not 0.
    ''' </summary>
    Public Shared Sub StartArmsWatchFolderAndPollsQueueOnlyWithTimerInterval()
        Dim polling As New Service("start", timerInterval:="1000")
        Dim folderOnly As New Service("start-no-timer", timerInterval:="0")
        For Each svc As Service In {polling, folderOnly}
            Equal(".xml", svc.Drop("m", Mitarbeiter).Single(), "folder intake")
            ' The queue is a folder under WMQ_ROOT, and each file in it stands for one message.
            File.WriteAllText(Path.Combine(svc.Queue, "q1.xml"), Mitarbeiter)
        Next
        WaitFor(Function() Not File.Exists(Path.Combine(polling.Queue, "q1.xml")), "the queue to be polled")
        ' The extra three seconds span several 1000 ms intervals, so a polling service would have
        ' taken the file by then.
        Threading.Thread.Sleep(3000)
        Check(File.Exists(Path.Combine(folderOnly.Queue, "q1.xml")), "TimerInterval 0 must not poll the queue")
    End Sub

    Public Shared Sub FolderIntakeSplitsTelegramsAndMarksFailures()
        Dim svc As New Service("folder")
        ' A file with two telegrams yields one copy of the whole file and one copy per telegram.
        ' Only the Unknown part gets .err. Drop sorts the suffixes, so the split copies come
        ' before unsplitted.
        Equal("split00001.xml|split00002.err|unsplitted.xml", String.Join("|", svc.Drop("two", Mitarbeiter, Unknown)), "debug copies")
        Equal(".xml", svc.Drop("one", Mitarbeiter).Single(), "a single telegram is not split")
    End Sub

    ''' <summary>
    ''' Five files arrive at once while a queue message waits. Every row must appear, and each input
    ''' must yield exactly one debug copy, none failed.
    ''' </summary>
    Public Shared Sub FilesDroppedTogetherAndAQueueMessageAreEachHandledOnce()
        Dim svc As New Service("together")
        Dim files As New Dictionary(Of String, String)
        For Each nr As Integer In {8900, 8901}
            files.Add("p" & nr, Telegram("Partner Stammdaten", <partner><avqObjKey><%= nr %></avqObjKey><typ>BP</typ><art>NAT</art><name>N</name></partner>))
            files.Add("a" & nr, Telegram("Adresse Stammdaten", <adresse><AvqObjId><%= nr %></AvqObjId><medium>post</medium><ort>Ort</ort></adresse>))
        Next
        files.Add("s", Telegram("Schrankfach Stammdaten", <vertrag><externeNr>8902</externeNr><formatierteNr>S-8902</formatierteNr><partnerNummer>8900</partnerNummer></vertrag>))
        For Each f In files
            ' The files are first written outside the watch folder and then moved in, so the
            ' service never sees a half-written file.
            File.WriteAllText(Path.Combine(svc.Dir, f.Key), f.Value)
        Next
        File.WriteAllText(Path.Combine(svc.Queue, "k.xml"), Telegram("Konto Stammdaten", <vertrag><externeNr>8903</externeNr><formatierteNr>K-8903</formatierteNr><partnerNummer>8900</partnerNummer></vertrag>))
        For Each f In files
            File.Move(Path.Combine(svc.Dir, f.Key), svc.Inp & f.Key & ".xml")
        Next
        ' Two partners, two addresses and two contracts give 6 rows in total. Waiting for the sum
        ' tolerates any order of handling.
        WaitFor(Function() CLng(Scalar("select (select count(*) from partner where nrpar00 in (8900, 8901)) + (select count(*) from partner_adresse where addr_obj_id in (8900, 8901)) + (select count(*) from vv where nevvg00 in ('000000008902', '000000008903'))")) = 6, "every row")
        Equal(0, Directory.GetFiles(svc.Inp).Length + Directory.GetFiles(svc.Queue).Length, "files and message taken")
        ' Five files and one queue message give 6 copies, all with .xml. The next check with no
        ' pattern rules out .err or split copies as well.
        Equal(files.Count + 1, Directory.GetFiles(svc.DebugDir, "*.xml").Length, "one debug copy each, none failed")
        Equal(files.Count + 1, Directory.GetFiles(svc.DebugDir).Length, "no other copy")
    End Sub

    Public Shared Sub QueueIntakeTakesTextMessagesAndSkipsOthers()
        Dim svc As New Service("queue")
        ' The binary message is skipped. Waiting for 3 debug copies while b.xml alone yields 3
        ' shows that the skipped message yields none.
        File.WriteAllBytes(Path.Combine(svc.Queue, "a.bin"), New Byte() {1, 2, 3})
        File.WriteAllText(Path.Combine(svc.Queue, "b.xml"), Mitarbeiter & Unknown)
        WaitFor(Function() Directory.GetFiles(svc.Queue).Length = 0, "the queue to be read")
        WaitFor(Function() Directory.GetFiles(svc.DebugDir).Length = 3, "the debug copies")
        ' Of b.xml's copies, only the second split, the Unknown telegram, is marked failed.
        Equal(1, Directory.GetFiles(svc.DebugDir, "*split00002.err").Length, "the failed telegram's copy")
        ' The empty queue ends the poll, and the next poll takes a new message.
        File.WriteAllText(Path.Combine(svc.Queue, "c.xml"), Mitarbeiter)
        ' A fourth copy proves that the poll which emptied the queue did not end intake for good.
        WaitFor(Function() Directory.GetFiles(svc.DebugDir).Length = 4, "the next poll")
    End Sub

    Public Shared Sub LoopQueueFalseReadsOneMessagePerPoll()
        Dim svc As New Service("queue-once", loopQueue:="false")
        File.WriteAllText(Path.Combine(svc.Queue, "1.xml"), Mitarbeiter)
        ' 1.xml is backdated a minute so it is the older of the two messages and is read first.
        File.SetLastWriteTimeUtc(Path.Combine(svc.Queue, "1.xml"), DateTime.UtcNow.AddMinutes(-1))
        File.WriteAllText(Path.Combine(svc.Queue, "2.xml"), Mitarbeiter)
        WaitFor(Function() Directory.GetFiles(svc.DebugDir).Length = 1, "the first message")
        ' This is checked right after the first copy appears: with LoopQueue false, that poll must
        ' not have taken 2.xml too.
        Check(File.Exists(Path.Combine(svc.Queue, "2.xml")), "the second message waits for the next poll")
        WaitFor(Function() Directory.GetFiles(svc.DebugDir).Length = 2, "the second message")
    End Sub

    Public Shared Sub UnreachableQueueIsTriedAgainAtTheNextPoll()
        ' The queue folder is missing at start and is created only after three seconds. The
        ' service must reach it at a later poll instead of giving up.
        Dim svc As New Service("queue-missing", makeQueue:=False)
        Threading.Thread.Sleep(3000)
        Directory.CreateDirectory(svc.Queue)
        File.WriteAllText(Path.Combine(svc.Queue, "late.xml"), Mitarbeiter)
        WaitFor(Function() Directory.GetFiles(svc.DebugDir).Length = 1, "the message after the queue came up")
    End Sub

    Public Shared Sub ErrorStopperAllowsFewerThanTheLimitWithinThePeriod()
        Dim stopper As New EDKB04.ErrorStopper
        ' With init(2, 1), the first insert must pass and the second must return False. After a
        ' pause of 2.1 s, the earlier events no longer count.
        stopper.init(2, 1)
        Check(stopper.insert(), "first event within the limit")
        Check(Not stopper.insert(), "second event reaches the limit")
        Threading.Thread.Sleep(2100)
        Check(stopper.insert(), "older events expire after the period")
    End Sub
End Class
