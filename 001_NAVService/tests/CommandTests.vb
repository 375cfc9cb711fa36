''' <summary>
''' Starts the service as mono-service does (OnStart) and plays the GUI over MMF; Restart stops it
''' and starts a new one, which reads the settings file again.
''' </summary>
Public Class CommandFixture
    Implements IDisposable
    ''' <summary>
    ''' Holds the service the fixture started last; Restart replaces it with a new NavService, so
    ''' Send and WaitFor always act on the current one.
    ''' </summary>
    Public Svc As NavService
    ''' <summary>
    ''' The folder of the service's assembly; tests read Zlist.dll, LogBook.log, NSF.cnf and
    ''' monitor.def there, joined with a backslash.
    ''' </summary>
    Public Dir As String = System.IO.Path.GetDirectoryName(GetType(NavService).Assembly.Location)
    ''' <summary>
    ''' A temp folder named with this process's id, so separate test runs don't share it; made in
    ''' New and deleted with everything in it by Dispose.
    ''' </summary>
    Public Work As String = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "navcmd" & System.Diagnostics.Process.GetCurrentProcess().Id)
    ''' <summary>
    ''' The tests' own messenger, queue and MMF transport; one set serves the whole fixture across
    ''' service restarts.
    ''' </summary>
    Private Messenger As New MsgConnect.MCMessenger, Queue As New MsgConnect.MCQueue, Transport As New MsgConnect.MCMMFTransport

    Public Sub New()
        System.IO.Directory.CreateDirectory(Work)
        Start()
        Queue.QueueName = "CommandTestsQueue"
        Queue.Messenger = Messenger
        Transport.Messenger = Messenger
        ' The name is built from the service's own messenger name plus "Tests", so Start must have
        ' run first to set Svc.
        Transport.MessengerName = Svc.Transport.MessengerName & "Tests"
        Transport.Active = True
    End Sub

    ''' <summary>
    ''' Reads a BackgroundWorker property by name through reflection, public or not; an unknown name
    ''' makes GetProperty return Nothing and the GetValue call throw.
    ''' </summary>
    Private Function Worker(ByVal Name As String) As System.ComponentModel.BackgroundWorker
        Return GetType(NavService).GetProperty(Name, System.Reflection.BindingFlags.NonPublic Or System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.Public).GetValue(Svc)
    End Function

    ''' <summary>
    ''' Polls the named worker every 50 ms for at most 20000 ms; on timeout it returns without
    ''' failing, leaving the next assertion to see the state.
    ''' </summary>
    Public Sub WaitFor(ByVal Name As String)
        Dim Waited As Integer
        Do While Worker(Name).IsBusy And Waited < 20000
            System.Threading.Thread.Sleep(50)
            Waited = Waited + 50
        Loop
    End Sub

    Private Sub Start()
        ' Captured before NavService is built, because its constructor changes the thread's
        ' context; it is put back once OnStart has run.
        Dim Ctx = System.Threading.SynchronizationContext.Current
        Svc = New NavService
        ' Its controls installed a WinForms context that nothing pumps here; without it the
        ' workers report their end on the thread pool (IsBusy then clears).
        System.Threading.SynchronizationContext.SetSynchronizationContext(Nothing)
        ' OnStart is protected, so it is called through reflection with an empty argument array.
        GetType(NavService).GetMethod("OnStart", System.Reflection.BindingFlags.NonPublic Or System.Reflection.BindingFlags.Instance).Invoke(Svc, New Object() {New String() {}})
        System.Threading.SynchronizationContext.SetSynchronizationContext(Ctx)
        ' Start returns only once BackgroundLoader is idle (or 20 s have passed), so the first
        ' command finds the load finished.
        WaitFor("BackgroundLoader")
    End Sub

    Private Sub [Stop]()
        ' OnStop takes no arguments, hence Nothing; the wait ends once the ComDipatch worker is
        ' idle.
        GetType(NavService).GetMethod("OnStop", System.Reflection.BindingFlags.NonPublic Or System.Reflection.BindingFlags.Instance).Invoke(Svc, Nothing)
        WaitFor("ComDipatch")
    End Sub

    ''' <summary>
    ''' A new instance reads the settings file again; zones, settings and engine state from earlier
    ''' tests are not kept in memory.
    ''' </summary>
    Public Sub Restart()
        [Stop]()
        Start()
    End Sub

    ''' <summary>
    ''' Sends to "MMF:&lt;service messenger&gt;|&lt;service queue&gt;" with a 30 s timeout and fails
    ''' the test if no reply comes; the reply fills the same Msg, whose Result and Data callers
    ''' read.
    ''' </summary>
    Public Function Send(ByVal Code As Integer, ByVal P1 As Integer, ByVal P2 As Integer, ByVal Text As String) As MsgConnect.MCMessage
        Dim Msg As MsgConnect.MCMessage, Res As Integer
        Msg = MsgConnect.MCMessenger.CreateMessageFromText(Code, P1, P2, Text, System.Text.Encoding.Unicode, True)
        Assert.True(Messenger.SendMessageTimeout("MMF:" & Svc.Transport.MessengerName & "|" & Svc.Queue.QueueName, Msg, 30000, False, Nothing, Res))
        Return Msg
    End Function

    ''' <summary>
    ''' Decodes the reply with Encoding.Default, not the Unicode used to send; empty data gives "".
    ''' </summary>
    Public Function Reply(ByVal Msg As MsgConnect.MCMessage) As String
        If Msg.DataSize = 0 Then Return ""
        Return System.Text.Encoding.Default.GetString(Msg.Data, 0, Msg.DataSize)
    End Function

    ' Engine up: message 10 with Param1 1 reloads it whether or not the service is registered.
    Public Sub EngineUp()
        ' Message 22 is the probe; only when it answers nonzero is the reload sent, so this costs
        ' one or two messages.
        If Send(22, 0, 0, "").Result <> 0 Then Assert.Equal(0, Send(10, 1, 0, "").Result)
    End Sub

    ''' <summary>
    ''' Creates any subfolders first, so names like "scan/eicar.com" work, and overwrites an
    ''' existing file; returns the full path.
    ''' </summary>
    Public Function NewFile(ByVal Name As String, ByVal Content() As Byte) As String
        NewFile = System.IO.Path.Combine(Work, Name)
        System.IO.Directory.CreateDirectory(System.IO.Path.GetDirectoryName(NewFile))
        System.IO.File.WriteAllBytes(NewFile, Content)
    End Function

    ''' <summary>
    ''' The test transport closes before the service stops, and Work is removed last with every file
    ''' the tests made.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Transport.Active = False
        [Stop]()
        System.IO.Directory.Delete(Work, True)
    End Sub
End Class

''' <summary>
''' One command each, sent over MMF to the running service on input made here.
''' </summary>
Public Class CommandTests
    Implements IClassFixture(Of CommandFixture)
    ''' <summary>
    ''' One fixture serves every test in this class, so state carries over; tests that change the
    ''' engine or service put it back with EngineUp or Restart.
    ''' </summary>
    Private F As CommandFixture
    ' The EICAR antivirus test file, kept as hex.
    Private Const EicarHex As String = "58354F2150254041505B345C505A58353428505E2937434329377D2445494341522D5354414E444152442D414E544956495255532D544553542D46494C452124482B482A"

    Public Sub New(ByVal Fixture As CommandFixture)
        F = Fixture
    End Sub

    ''' <summary>
    ''' Two hex characters per byte, e.g. "0A1F" gives {10, 31}; an odd trailing character is
    ''' dropped by the integer division.
    ''' </summary>
    Private Shared Function Bytes(ByVal HexText As String) As Byte()
        Dim b(HexText.Length \ 2 - 1) As Byte
        For i As Integer = 0 To b.Length - 1
            b(i) = Convert.ToByte(HexText.Substring(i * 2, 2), 16)
        Next
        Return b
    End Function

    <Fact>
    Public Sub ScanFindsTheEicarFileAndPassesACleanOne()
        F.EngineUp()
        Dim Msg = F.Send(0, 0, 0, F.NewFile("clean.txt", System.Text.Encoding.ASCII.GetBytes("nothing here")))
        Assert.Equal(0, Msg.Result)
        Assert.Equal("Clean", F.Reply(Msg))
        Msg = F.Send(0, 0, 0, F.NewFile("eicar.com", Bytes(EicarHex)))
        ' The detected file answers 6 where the clean one answered 0, and the reply text names it.
        Assert.Equal(6, Msg.Result)
        Assert.Contains("EICAR", F.Reply(Msg))
    End Sub

    <Fact>
    Public Sub QuickScanDeletesOnlyAFileTheEngineDetects()
        F.EngineUp()
        Dim Eicar = F.NewFile("scan/eicar.com", Bytes(EicarHex)), Clean = F.NewFile("scan/clean.txt", {1})
        ' With Param2 2 the detected file answers 2000 and is removed; the clean file answers 0
        ' and stays.
        Assert.Equal(2000, F.Send(6, 0, 2, Eicar).Result)
        Assert.False(System.IO.File.Exists(Eicar))
        Assert.Equal(0, F.Send(6, 0, 2, Clean).Result)
        ' The object after ">" lies inside the file: the whole file name is scanned.
        Assert.Equal(0, F.Send(6, 0, 1, Clean & ">inner").Result)
        ' After message 9, message 6 answers -1 and deletes nothing; EngineUp at the end restores
        ' the engine for later tests.
        F.Send(9, 0, 0, "")
        Assert.Equal(-1, F.Send(6, 0, 3, Clean).Result)
        Assert.True(System.IO.File.Exists(Clean))
        F.EngineUp()
    End Sub

    <Fact>
    Public Sub EngineStopsAndOnlyAReloadStartsItWhileUnregistered()
        F.EngineUp()
        F.Send(9, 0, 0, "")
        Assert.Equal(-1, F.Send(22, 0, 0, "").Result)
        ' No registration here: message 8 leaves the engine down.
        Assert.Equal(-1, F.Send(8, 0, 0, "").Result)
        ' The reload brings the engine up with no registration, and the probe then answers 0.
        Assert.Equal(0, F.Send(10, 1, 0, "").Result)
        Assert.Equal(0, F.Send(22, 0, 0, "").Result)
        ' Message 2 stops protection; its answer still reaches the GUI.
        Assert.Equal("Stoped", F.Reply(F.Send(2, 0, 0, "")))
        ' A fresh service for the tests that follow, since message 2 stopped protection on this
        ' one.
        F.Restart()
    End Sub

    <Fact>
    Public Sub ZoneIsSetThenAppended()
        ' Param1 0 writes the zone, Param1 1 appends one; Zlist.dll then holds one path per line
        ' in order.
        Assert.Equal(1, F.Send(15, 0, 0, F.Work & "/zonaA").Result)
        Assert.Equal(1, F.Send(15, 1, 0, F.Work & "/zonaB").Result)
        Assert.Equal({F.Work & "/zonaA", F.Work & "/zonaB"}, System.IO.File.ReadAllLines(F.Dir & "\Zlist.dll"))
    End Sub

    <Fact>
    Public Sub LogbookGetsTheEventWithTheTime()
        ' The data's fields are separated by "&"; only the first two appear in the log line, after
        ' the time.
        F.Send(17, 0, 0, "Mensaje prueba&Evento prueba&1&Tests")
        Dim Lines = System.IO.File.ReadAllLines(F.Dir & "\LogBook.log"), Last = Lines(Lines.Length - 1)
        Assert.EndsWith("|Mensaje prueba|Evento prueba", Last)
        ' The time field must match this exact format; Nothing uses the current culture.
        Assert.True(DateTime.TryParseExact(Last.Split("|"c)(0), "dd/MM/yyyy HH:mm:ss", Nothing, Globalization.DateTimeStyles.None, Nothing))
    End Sub

    <Fact>
    Public Sub EmptyDataIsAnsweredWithoutEffect()
        ' Set Zone with no data empties the zone list (1 from WriteZone, not the error path's 0).
        Assert.Equal(1, F.Send(15, 0, 0, "").Result)
        ' A single empty line means the file holds just a line break.
        Assert.Equal({""}, System.IO.File.ReadAllLines(F.Dir & "\Zlist.dll"))
        ' A missing log counts as zero lines, so the comparison holds whether or not the file
        ' exists.
        Dim Before = If(System.IO.File.Exists(F.Dir & "\LogBook.log"), System.IO.File.ReadAllLines(F.Dir & "\LogBook.log").Length, 0)
        Assert.Equal(0, F.Send(17, 0, 0, "").Result)
        Assert.Equal(Before, If(System.IO.File.Exists(F.Dir & "\LogBook.log"), System.IO.File.ReadAllLines(F.Dir & "\LogBook.log").Length, 0))
    End Sub

    <Fact>
    Public Sub QuarantineDeleteOnlyInsideTheFolder()
        Dim Q = F.Work & "/Q"
        ' Message 18 takes Key=Value pairs separated by "|".
        F.Send(18, 0, 0, "QuarenteneFolder=" & Q)
        Dim Inside = F.NewFile("Q/in.bin", {1}), Outside = F.NewFile("out.bin", {1})
        ' The path is the middle "|" field: inside Q it answers 1 and deletes; outside, even
        ' through "..", it answers 0 and the file stays.
        Assert.Equal(1, F.Send(20, 0, 0, "x|" & Inside & "|y").Result)
        Assert.False(System.IO.File.Exists(Inside))
        Assert.Equal(0, F.Send(20, 0, 0, "x|" & Outside & "|y").Result)
        Assert.Equal(0, F.Send(20, 0, 0, "x|" & Q & "/../out.bin|y").Result)
        Assert.True(System.IO.File.Exists(Outside))
    End Sub

    <Fact>
    Public Sub SettingsAreSavedAndReadBackOnRestart()
        Dim Q1 = F.Work & "/Q1", Q2 = F.Work & "/Q2"
        ' Both settings in one message; the copy keeps NSF.cnf as it stands with Q2.
        F.Send(18, 0, 0, "QuarenteneFolder=" & Q2 & "|DeleteFilesAfter=7")
        System.IO.File.Copy(F.Dir & "\NSF.cnf", F.Work & "/saved.cnf", True)
        F.Send(18, 0, 0, "QuarenteneFolder=" & Q1)
        ' Shows the running service now uses Q1.
        Assert.Equal(1, F.Send(20, 0, 0, "x|" & F.NewFile("Q1/a", {1}) & "|y").Result)
        ' The file now says Q2 while the service holds Q1: a restart must read Q2 back.
        System.IO.File.Copy(F.Work & "/saved.cnf", F.Dir & "\NSF.cnf", True)
        F.Restart()
        ' After the restart Q1 is refused and Q2 accepted, so the setting came from the file.
        Assert.Equal(0, F.Send(20, 0, 0, "x|" & F.NewFile("Q1/b", {1}) & "|y").Result)
        Assert.Equal(1, F.Send(20, 0, 0, "x|" & F.NewFile("Q2/c", {1}) & "|y").Result)
    End Sub

    <Fact>
    Public Sub ActivationIsRefusedAndWritesNoRegistration()
        Dim Server As System.Diagnostics.Process = Nothing, Script = F.Dir
        ' Recorded first so the final check holds whether or not a registration existed.
        Dim Registered = System.IO.File.Exists(F.Dir & "\NSR.cnf")
        ' Walks up from Dir until the script is found; if no parent has it, GetDirectoryName
        ' yields Nothing and Path.Combine throws.
        Do Until System.IO.File.Exists(System.IO.Path.Combine(Script, "stubs/activation/activation_server.py"))
            Script = System.IO.Path.GetDirectoryName(Script)
        Loop
        ' No server: no answer (0). The stand-in server: refused (1).
        Assert.Equal(0, F.Send(19, 0, 0, "UserName=Prueba|email=p@example.com").Result)
        ' Up to 50 connection attempts 100 ms apart wait for the server to listen; the first
        ' success leaves the loop.
        Server = System.Diagnostics.Process.Start("python3", System.IO.Path.Combine(Script, "stubs/activation/activation_server.py") & " 8370")
        Try
            For i As Integer = 1 To 50
                Try
                    Call New System.Net.Sockets.TcpClient("127.0.0.1", 8370).Close()
                    Exit For
                Catch ex As System.Net.Sockets.SocketException
                    System.Threading.Thread.Sleep(100)
                End Try
            Next
            Dim Msg = F.Send(19, 0, 0, "UserName=Prueba|email=p@example.com")
            Assert.Equal(1, Msg.Result)
            Assert.Equal("", F.Reply(Msg))
        Finally
            ' In Finally so the server process ends even when an assertion fails.
            Server.Kill()
        End Try
        Assert.Equal(Registered, System.IO.File.Exists(F.Dir & "\NSR.cnf"))
    End Sub

    <Fact>
    Public Sub UpdateInstallsDefinitionsFromAFolderAndNotFromAMissingOne()
        ' The module is reached through reflection to reset and read its Shared fields.
        Dim Gral = GetType(NavService).Assembly.GetType("NAVService.ModuleGral")
        ' Lines separated by LF; the DATE value 203001020304 is read back by message 5 as
        ' "2030/01/02 03:04".
        Dim Defs = "DATE 203001020304" & vbLf & "EICAR-Test-File 1 " & EicarHex & vbLf & "Prueba 24 4E415654455354" & vbLf
        F.EngineUp()
        F.NewFile("upd/monitor.def", System.Text.Encoding.ASCII.GetBytes(Defs))
        ' Keeps the program folder's definitions so the last update can put them back.
        F.NewFile("orig/monitor.def", System.IO.File.ReadAllBytes(F.Dir & "/monitor.def"))
        ' As on a fresh install, with no NSF.cnf: OtherLocation was never set.
        Gral.GetField("OtherLocation").SetValue(Nothing, Nothing)
        F.Send(18, 0, 0, "UpdateFrom=" & F.Work & "/upd")
        F.Send(3, 0, 0, "")
        F.WaitFor("UpdateComm")
        ' UpdateError is read once UpdateComm is idle.
        Assert.Equal(0, Gral.GetField("UpdateError").GetValue(Nothing))
        Assert.Equal("2|0", F.Reply(F.Send(4, 0, 0, "")))
        Assert.Equal("2030/01/02 03:04|0", F.Reply(F.Send(5, 0, 0, "")))
        ' An update from a missing folder leaves both replies unchanged: the installed definitions
        ' stay.
        F.Send(18, 0, 0, "UpdateFrom=" & F.Work & "/none")
        F.Send(3, 0, 0, "")
        F.WaitFor("UpdateComm")
        Assert.Equal("2|0", F.Reply(F.Send(4, 0, 0, "")))
        Assert.Equal("2030/01/02 03:04|0", F.Reply(F.Send(5, 0, 0, "")))
        ' Back to the definitions the program folder had.
        F.Send(18, 0, 0, "UpdateFrom=" & F.Work & "/orig")
        F.Send(3, 0, 0, "")
        F.WaitFor("UpdateComm")
    End Sub
End Class
