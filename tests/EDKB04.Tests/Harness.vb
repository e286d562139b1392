Imports System.Diagnostics
Imports System.Threading

''' <summary>Runs every public shared Sub of the classes named *Tests; the last line counts them.</summary>
Public Module Runner
    Public Function Main() As Integer
        Dim passed As Integer = 0, failed As Integer = 0
        Try
            For Each t As Type In GetType(Runner).Assembly.GetTypes().Where(Function(x) x.Name.EndsWith("Tests")).OrderBy(Function(x) x.Name)
                For Each m As Reflection.MethodInfo In t.GetMethods(Reflection.BindingFlags.Public Or Reflection.BindingFlags.Static Or Reflection.BindingFlags.DeclaredOnly)
                    Try
                        m.Invoke(Nothing, Nothing)
                        passed += 1
                        Console.WriteLine("PASS " & t.Name & "." & m.Name)
                    Catch ex As Reflection.TargetInvocationException
                        failed += 1
                        Console.WriteLine("FAIL " & t.Name & "." & m.Name & ": " & ex.InnerException.Message)
                    End Try
                Next
            Next
        Finally
            Service.StopAll()
        End Try
        Console.WriteLine(passed & " passed, " & failed & " failed")
        Return If(failed = 0, 0, 1)
    End Function

    Public Sub Check(condition As Boolean, what As String)
        If Not condition Then Throw New Exception(what)
    End Sub

    Public Sub Equal(expected As Object, actual As Object, what As String)
        Check(Object.Equals(expected, actual), what & ": expected <" & Convert.ToString(expected) & ">, got <" & Convert.ToString(actual) & ">")
    End Sub

    Public Sub WaitFor(condition As Func(Of Boolean), what As String, Optional seconds As Integer = 20)
        Dim deadline As DateTime = DateTime.Now.AddSeconds(seconds)
        While Not condition()
            If DateTime.Now > deadline Then Throw New Exception("timed out waiting for " & what)
            Thread.Sleep(100)
        End While
    End Sub

    ''' <summary>A telegram as the bank sends it: the declaration, then the message.</summary>
    Public Function Telegram(resultName As String, ParamArray content As Object()) As String
        Return "<?xml version=""1.0"" encoding=""utf-8""?>" & <ds><resultName><%= resultName %></resultName><%= content %></ds>.ToString() & vbLf
    End Function
End Module

''' <summary>
''' A copy of the built service in a folder of its own, with its own config, started with mono as
''' a user starts it: watch folder inp/, debug copies in debug/, its queue mq/EDKB04.IN.
''' </summary>
Public Class Service
    Private Shared ReadOnly running As New List(Of Process)
    Private Shared dbService As Service
    Public ReadOnly Dir As String, Inp As String, DebugDir As String, Queue As String

    Public Sub New(name As String, Optional timerInterval As String = "1000", Optional loopQueue As String = "true", Optional makeQueue As Boolean = True)
        Dir = Path.Combine(Path.GetTempPath(), "edkb04-tests", name)
        If Directory.Exists(Dir) Then Directory.Delete(Dir, True)
        Inp = Path.Combine(Dir, "inp") & "/"
        DebugDir = Path.Combine(Dir, "debug") & "/"
        Queue = Path.Combine(Dir, "mq", "EDKB04.IN")
        Directory.CreateDirectory(Inp)
        Directory.CreateDirectory(DebugDir)
        If makeQueue Then Directory.CreateDirectory(Queue)
        For Each f As String In Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory)
            If Not Path.GetFileName(f).StartsWith("EDKB04.Tests") Then File.Copy(f, Path.Combine(Dir, Path.GetFileName(f)))
        Next
        Dim settings As New Dictionary(Of String, String) From {
            {"Watchdir", Inp}, {"DebugDir", DebugDir}, {"DebugMode", "true"}, {"WriteUnsplittedFile", "1"}, {"WaitForBrake", "0"},
            {"TimerInterval", timerInterval}, {"LoopQueue", loopQueue}, {"MQHostname", "localhost"}, {"MQPort", "1414"},
            {"MQChannel", "EDKB04.SVRCONN"}, {"MQQueueName", "EDKB04.IN"}, {"nb_errors", "5"}, {"nb_seconds", "60"},
            {"SqlTimeout", "30"}, {"CDMuter", "1"}, {"DefaultBetreuerID", "1"}, {"ConnectionString_edoka", Database.ConnectionString}}
        Dim config As XElement = <configuration><appSettings><%= From s In settings Select <add key=<%= s.Key %> value=<%= s.Value %>/> %></appSettings></configuration>
        config.Save(Path.Combine(Dir, "EDKB04.exe.config"))
        Dim start As New ProcessStartInfo("mono", "EDKB04.exe") With {.WorkingDirectory = Dir, .UseShellExecute = False}
        start.EnvironmentVariables("MONO_IOMAP") = "all"
        start.EnvironmentVariables("WMQ_ROOT") = Path.Combine(Dir, "mq")
        start.EnvironmentVariables("MONO_TRACE_LISTENER") = Path.Combine(Dir, "service.log")
        running.Add(Process.Start(start))
        Thread.Sleep(2000)
    End Sub

    ''' <summary>One service for the database jobs.</summary>
    Public Shared ReadOnly Property Db As Service
        Get
            If dbService Is Nothing Then dbService = New Service("db")
            Return dbService
        End Get
    End Property

    Public Shared Sub StopAll()
        For Each p As Process In running
            If Not p.HasExited Then p.Kill()
        Next
    End Sub

    ''' <summary>
    ''' Moves a file with these telegrams into the watch folder, waits until the service has
    ''' handled and deleted it, and returns the names of its debug copies.
    ''' </summary>
    Public Function Drop(name As String, ParamArray telegrams As String()) As String()
        Dim temp As String = Path.Combine(Dir, name & ".xml")
        File.WriteAllText(temp, String.Join("", telegrams))
        File.Move(temp, Inp & name & ".xml")
        WaitFor(Function() Not File.Exists(Inp & name & ".xml"), name & " to be handled")
        Return Directory.GetFiles(DebugDir, name & "_*").Select(Function(f) Path.GetFileName(f).Substring(name.Length + 19)).OrderBy(Function(f) f).ToArray()
    End Function

    ''' <summary>Drops one telegram and tells whether the service handled it without error.</summary>
    Public Function Succeeds(name As String, telegram As String) As Boolean
        Return Drop(name, telegram).Single() = ".xml"
    End Function
End Class

''' <summary>The archive database, reached through the SQL Server stand-in.</summary>
Public Module Database
    Public Const ConnectionString As String = "Data Source=127.0.0.1,1433;Initial Catalog=edoka;User ID=test;Password=test;Encrypt=False"

    ''' <summary>Runs the SQL with the values as @p0, @p1, … and returns its rows.</summary>
    Public Function Rows(sql As String, ParamArray values As Object()) As DataRow()
        Using connection As New SqlConnection(ConnectionString), adapter As New SqlDataAdapter(sql, connection)
            For i As Integer = 0 To values.Length - 1
                adapter.SelectCommand.Parameters.AddWithValue("@p" & i, values(i))
            Next
            Dim table As New DataTable
            adapter.Fill(table)
            Return table.Select()
        End Using
    End Function

    Public Function Scalar(sql As String, ParamArray values As Object()) As Object
        Dim result As DataRow() = Rows(sql, values)
        Return If(result.Length = 0, Nothing, result(0)(0))
    End Function
End Module
