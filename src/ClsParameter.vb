Imports System.Configuration

''' <summary>
''' The service's settings, read from the appSettings of its config file (EDKB04.exe.config).
''' </summary>
Public Class ClsParameter
    Public Property Watchdir As String
    Public Property DebugDir As String
    Public Property DebugMode As Boolean
    Public Property WriteUnsplittedFile As Integer
    Public Property WaitForBrake As Integer
    Public Property TimerInterval As String
    Public Property LoopQueue As String
    Public Property MQHostname As String
    Public Property MQPort As String
    Public Property MQChannel As String
    Public Property MQQueueName As String
    Public Property nb_errors As Integer
    Public Property nb_seconds As Integer
    Public Property SqlTimeout As Integer
    Public Property CDMuter As String
    Public Property DefaultBetreuerID As String

    Public Sub Loadparameters()
        Dim s As Specialized.NameValueCollection = ConfigurationManager.AppSettings
        Watchdir = s("Watchdir")
        DebugDir = s("DebugDir")
        DebugMode = CBool(s("DebugMode"))
        WriteUnsplittedFile = CInt(s("WriteUnsplittedFile"))
        WaitForBrake = CInt(s("WaitForBrake"))
        TimerInterval = s("TimerInterval")
        LoopQueue = s("LoopQueue")
        MQHostname = s("MQHostname")
        MQPort = s("MQPort")
        MQChannel = s("MQChannel")
        MQQueueName = s("MQQueueName")
        nb_errors = CInt(s("nb_errors"))
        nb_seconds = CInt(s("nb_seconds"))
        SqlTimeout = CInt(s("SqlTimeout"))
        CDMuter = s("CDMuter")
        DefaultBetreuerID = s("DefaultBetreuerID")
    End Sub
End Class
