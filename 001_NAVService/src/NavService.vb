' Runs a Windows service that puts a scanning engine and a real-time monitor behind a message
' queue, so that client processes in the same session can drive them. OnStart builds the
' messenger, queue and session-named transport, then starts a worker that pumps messages into
' Queue_OnUnhandledMessage, where each message code picks an engine action and the reply goes back
' in the message's Data. Configuration and registration come from encrypted files at start;
' registration is then checked on a timer, and the patcher is launched on another. Shared fields
' tie the parts together: engineup (0 means loaded), caduced, ActMonitor and the Monitor worker,
' whose IsBusy flag means monitoring is running. Option Compare Text makes every string Select
' Case and InStr here case-insensitive by default.
Option Compare Text
Imports MsgConnect
Imports Microsoft.VisualBasic.Interaction
Imports Microsoft.VisualBasic.FileSystem

Imports System.Timers

Partial Public Class NavService
    ''' <summary>
    ''' Shared by Queue and Transport. Nothing arrives at the queue unless ComDipatch keeps calling
    ''' DispatchMessages on it.
    ''' </summary>
    Public WithEvents Messenger As MCMessenger
    Public WithEvents Queue As MCQueue
    Public WithEvents Transport As MCMMFTransport
    ''' <summary>
    ''' Debug window. It is created in the constructor so that it exists before any worker or
    ''' handler appends to txtdbg, and it is shown modally by BackgroundDebug.
    ''' </summary>
    Public WithEvents FrmDbg As FormDbg
    Public WithEvents FrmUpd As FormDbg
    ''' <summary>
    ''' Declared WithEvents so that the DatosRecibidos and Desconectado handlers attach whenever
    ''' writereg assigns a new client and detach when it is set back to Nothing.
    ''' </summary>
    Public WithEvents Sckt As SocketCliente
    Public blockPB As Boolean
    Public ivar As Integer
    Public RegCmdDemo As String
    Private Property Xstr As String

    ''' <summary>
    ''' FrmDbg must exist before OnStart, because the BackgroundDebug worker and every logging line
    ''' below dereference it.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        ' Llamada necesaria al diseñador
        InitializeComponent()

        ' Agregue el código de inicialización después de la llamada a InitializeComponent

        FrmDbg = New FormDbg

    End Sub

    ''' <summary>
    ''' The order matters. Messaging comes up first so that requests can be served while the engine
    ''' loads, then configuration and registration are read, and only then do the loader worker and
    ''' the timers start.
    ''' </summary>
    Protected Overrides Sub OnStart(ByVal args() As String)
        Dim Archivo As Integer

        ' The session ID is part of both this service's transport name and the server address in
        ' pingme, so each session gets its own endpoint.
        pID = GetCurrentProcessId()
        ProcessIdToSessionId(pID, SID)

        Messenger = New MCMessenger
        Queue = New MCQueue
        ' Clients reach this service by its messenger name plus this queue name, so changing
        ' either string breaks every client.
        Queue.QueueName = "PELDEVIOServiceQueue"
        Queue.Messenger = Messenger
        Transport = New MCMMFTransport
        Transport.Messenger = Messenger
        ' Messenger must be assigned before Active is set, because activation registers the
        ' transport under this session-specific name.
        Transport.MessengerName = "Session\" & SID & "\PELDEVIOService"
        Transport.Active = True

        ' exitcom must be True before the worker starts. The dispatch loop runs while it stays
        ' True, and OnStop clears it to end the loop.
        exitcom = True
        ComDipatch.RunWorkerAsync()

        ' Each line of NSF.cnf is decrypted and passed to RefreshConf. writeConf writes one pair
        ' per line, so a line carries a single Name=value and the "|" split in RefreshConf yields
        ' just that entry.
        If My.Computer.FileSystem.FileExists(My.Application.Info.DirectoryPath & "\NSF.cnf") Then
            Archivo = FreeFile()
            FileOpen(Archivo, My.Application.Info.DirectoryPath & "\NSF.cnf", OpenMode.Input)
            Do While Not EOF(Archivo)
                RefreshConf(decripto(LineInput(Archivo)))
            Loop
            FileClose(Archivo)
        End If
        ' Registration fields come from NSR.cnf, one encrypted Name=value per line. Unknown or
        ' malformed lines are ignored because loadreg's result is not checked.
        If My.Computer.FileSystem.FileExists(My.Application.Info.DirectoryPath & "\NSR.cnf") Then
            Archivo = FreeFile()
            FileOpen(Archivo, My.Application.Info.DirectoryPath & "\NSR.cnf", OpenMode.Input)
            Do While Not EOF(Archivo)
                loadreg(decripto(LineInput(Archivo)))
            Loop
            FileClose(Archivo)
        End If
        ' LastPatch has to be set before TimerPatch is enabled, because TimerPatch_Elapsed parses
        ' it by fixed character offsets.
        LastPatch = getLastPatchAsk()
        ' Running the registration check once, synchronously, sets caduced before BackgroundLoader
        ' decides whether to start the monitor.
        TimerReg_Elapsed(TimerReg, Nothing)

        BackgroundDebug.RunWorkerAsync()
        BackgroundLoader.RunWorkerAsync()
        TimerReg.Enabled = True
        TimerPatch.Enabled = True
    End Sub

    ''' <summary>
    ''' The timers are stopped first so that no TimerReg or TimerRLoad elapse restarts the monitor
    ''' while shutdown is unloading it. This method also runs for message code 2, and clearing
    ''' exitcom then ends the dispatch loop after its current pass.
    ''' </summary>
    Protected Overrides Sub OnStop()
        TimerReg.Enabled = False
        TimerPatch.Enabled = False
        TimerRLoad.Enabled = False
        If Monitor.IsBusy Then
            UnLoadMonitor()
        End If
        Unloadengines()
        exitcom = False
    End Sub
    ''' <summary>
    ''' ShowDialog blocks this worker for as long as the window is open, which gives the form its
    ''' own message loop apart from the service thread.
    ''' </summary>
    Private Sub BackgroundDebug_DoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles BackgroundDebug.DoWork
        FrmDbg.ShowDialog()
    End Sub

    ''' <summary>
    ''' Polls the messenger every 50 ms until OnStop clears exitcom. Only after the loop ends is the
    ''' transport deactivated, so the endpoint stays live for the whole service run.
    ''' </summary>
    Private Sub ComDipatch_DoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles ComDipatch.DoWork
        Do
            Messenger.DispatchMessages()
            Sleep(50)
        Loop While exitcom
        Transport.Active = False
    End Sub

    ''' <summary>
    ''' LoadMonitor blocks until monitoring stops, so Monitor.IsBusy stays True for exactly as long
    ''' as the monitor runs. Every other start and stop check relies on this.
    ''' </summary>
    Private Sub Monitor_DoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles Monitor.DoWork
        FrmDbg.txtdbg.Text = FrmDbg.txtdbg.Text & "Inicio servicio monitoreo" & vbCrLf
        Dim RMl As Integer
        RMl = LoadMonitor()
        FrmDbg.txtdbg.Text = FrmDbg.txtdbg.Text & "Terminó monitoreo:" & RMl & vbCrLf
    End Sub

    ''' <summary>
    ''' The zone list is loaded before the engine and loaded again before the monitor starts.
    ''' engineup ends as 0 on success or as the engine's error code. The monitor starts only when it
    ''' is enabled and registration has not expired.
    ''' </summary>
    Private Sub BackgroundLoader_DoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles BackgroundLoader.DoWork
        FrmDbg.txtdbg.Text = FrmDbg.txtdbg.Text & "Inicializando" & vbCrLf
        LoadZone()
        LoaderSub()
        If engineup <> 0 Then
            FrmDbg.txtdbg.Text = FrmDbg.txtdbg.Text & "Motor error:" & engineup & vbCrLf
        Else
            FrmDbg.txtdbg.Text = FrmDbg.txtdbg.Text & "Motor inicializado" & vbCrLf
            If ActMonitor = 1 And Not caduced Then
                LoadZone()
                Monitor.RunWorkerAsync()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Sends code 200 to the server queue in the same session. The address format is
    ''' "MMF:Session\&lt;SID&gt;\&lt;messenger&gt;|&lt;queue&gt;". The send result is not used.
    ''' </summary>
    Private Sub pingme()
        Dim Reply As MCMessage
        Dim Res As Integer

        Reply = New MCMessage
        Reply.MsgCode = 200

        Res = Messenger.SendMessage("MMF:Session\" & SID & "\" & "PELDEVIOServer|PELDEVIOServerQueue", Reply, Nothing)
    End Sub
    ''' <summary>
    ''' Returns the first line of PatchMe.log. Without the file it returns a default in the same
    ''' "dd/MM/yyyy HH:mm" layout, because TimerPatch_Elapsed slices that text at fixed positions.
    ''' </summary>
    Private Function getLastPatchAsk() As String
        Dim Arch As Integer
        If My.Computer.FileSystem.FileExists(My.Application.Info.DirectoryPath & "\PatchMe.log") Then
            Arch = FreeFile()
            FileOpen(Arch, My.Application.Info.DirectoryPath & "\PatchMe.log", OpenMode.Input)
            getLastPatchAsk = LineInput(Arch)
            FileClose(Arch)
        Else
            getLastPatchAsk = "01/01/2011 12:00"
        End If
    End Function
    ''' <summary>
    ''' Splits a registration line at its first "=" and stores the value in the matching field. For
    ''' example, "Noserie=123" gives t=8, Varx=Substring(8, 3)="123" and key "Noserie", and the key
    ''' match ignores case. A line with no "=" gives t=0, so Substring(0, -1) raises an error and
    ''' the handler returns False. Unknown keys also return False.
    ''' </summary>
    Private Function loadreg(ByVal strline As String) As Boolean
        Dim t As Integer, Varx As String
        On Error GoTo loadcnfc
        t = InStr(1, strline, "=", CompareMethod.Text)
        Varx = strline.Substring(t, Len(strline) - t)
        strline = strline.Substring(0, t - 1)
        Select Case strline
            Case "UserName"
                UserName = Varx
                Return True
            Case "SerialVol"
                SerialVol = Varx
                Return True
            Case "email"
                email = Varx
                Return True
            Case "Noserie"
                NoSerie = Varx
                Return True
            Case "fechainicio"
                fechainicio = Varx
                Return True
            Case "fechafinal"
                fechafinal = Varx
                Return True
            Case "Password"
                PassPhrase = Varx
                Return True
            Case Else
                Return False
        End Select
        Exit Function
loadcnfc:
        loadreg = False
        Exit Function
    End Function
    ''' <summary>
    ''' InStr is 1-based, so Substring(0, pos-1) keeps the text before the first null. For example,
    ''' "abc" &amp; vbNullChar &amp; "x" gives pos 4 and returns "abc". A leading null returns an
    ''' empty string.
    ''' </summary>
    Function StripTerminator(ByVal strString As String) As String
        Dim intZeroPos As Integer
        'locate the first null character
        intZeroPos = InStr(strString, vbNullChar)

        If intZeroPos > 0 Then
            'if found, extract everyting to the left
            'of the null and return it
            StripTerminator = strString.Substring(0, intZeroPos - 1)
        Else
            'if no null found, return the string intact
            StripTerminator = strString
        End If
    End Function


    ''' <summary>
    ''' Shell returns the new process ID, and OpenProcess turns it into a query handle. The loop
    ''' polls the exit code every 100 ms until the process is no longer STILL_ACTIVE, so the caller
    ''' is blocked until the command finishes.
    ''' </summary>
    Public Sub ExecCmdNoFocus(ByVal CmdLine As String)
        Dim retval As Integer, hProcess As Integer
        Dim exitcode As Integer

        hProcess = OpenProcess(PROCESS_QUERY_INFORMATION, 0, Shell(CmdLine, vbNormalFocus))
        Do
            retval = GetExitCodeProcess(hProcess, exitcode)
            Sleep(100)
        Loop While exitcode = STILL_ACTIVE
        CloseHandle(hProcess)

    End Sub

    ''' <summary>
    ''' Round-trips through UTF-16 and returns the input with one trailing null char. In case 6 this
    ''' makes the split delimiter the two characters "\" plus null.
    ''' </summary>
    Private Function StrConvert(ByVal str As String) As String
        Dim b() As Byte = System.Text.Encoding.Unicode.GetBytes(str & vbNullChar)
        Return System.Text.Encoding.Unicode.GetString(b)
    End Function
    ''' <summary>
    ''' Encodes as UTF-16 and decodes those bytes as UTF-8. For ASCII input "ab", the bytes 61 00 62
    ''' 00 00 00 come back as a, null, b, null, null.
    ''' </summary>
    Private Function StrConvertUTF8(ByVal str As String) As String
        Dim b() As Byte = System.Text.Encoding.Unicode.GetBytes(str & vbNullChar)
        Return System.Text.Encoding.UTF8.GetString(b)
    End Function
    ''' <summary>
    ''' Same round trip as StrConvert, but with no terminator appended.
    ''' </summary>
    Private Function StrConvertF(ByVal str As String) As String
        Dim b() As Byte = System.Text.Encoding.Unicode.GetBytes(str)
        Return System.Text.Encoding.Unicode.GetString(b)
    End Function


    Private Sub Queue_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Queue.Disposed

    End Sub
    ''' <summary>
    ''' Central dispatcher for every queued request. The request text is decoded, a Select on
    ''' MsgCode performs the action, Result carries a numeric outcome, and msgresult becomes the
    ''' reply Data. Fields such as alertaProc, engineup and the workers persist between requests.
    ''' </summary>
    Private Sub Queue_OnUnhandledMessage(ByVal Sender As Object, ByVal Args As MsgConnect.MCHandleMessageEventArgs) Handles Queue.OnUnhandledMessage
        Dim strdata As String, msgresult As String
        Dim i As Integer, j As Integer, retnull As Integer
        Dim Pount As Integer, scan As ScanFileStruct
        Dim retstr As System.Text.StringBuilder
        Dim Delim As String, alertname As String, AlertThread As String, Paths() As String
        Dim alertpath As String, alertstate As String, alertobj As String

        ' Any runtime error jumps to merr. That path logs the code and leaves Handled unset and
        ' Data as it was received.
        On Error GoTo merr
        ' Reused as an output buffer for the native getters. Each use sets Length to Capacity-1
        ' (1023 chars), fills it with nulls, lets the call write into it, then truncates it to the
        ' returned length.
        retstr = New System.Text.StringBuilder(1024)
        If FrmDbg.Check.Checked Then
            FrmDbg.txtdbg.Text = FrmDbg.txtdbg.Text & "Code(" & Args.Message.MsgCode & ")" & vbCrLf
            PrintDebug("Code(" & Args.Message.MsgCode & ")" & vbCrLf)
        End If

        msgresult = ""
        alertname = ""
        AlertThread = ""
        alertstate = ""
        alertobj = ""


        strdata = ""
        ' Request data is read as UTF-16. When Data is Nothing, strdata stays empty and each case
        ' handles the empty string itself.
        If Args.Message.Data IsNot Nothing Then strdata = System.Text.Encoding.Unicode.GetString(Args.Message.Data)
        Delim = "�"

        ' Code 15 hands its text to WriteZone and WriteZoneAppend, so its line breaks are kept.
        ' Every other code has CR/LF pairs removed.
        If Args.Message.MsgCode <> 15 Then
            strdata = Replace(strdata, vbCrLf, "", , , CompareMethod.Binary)
        End If
        ' This delimiter character is stripped from the whole request before any case parses it.
        strdata = Replace(strdata, Delim, "", , , CompareMethod.Binary)
        Select Case Args.Message.MsgCode
            ' Scans the path in strdata. The reply is "Clean", "Error", or one record per alert.
            ' For example, two alerts give "|path|Type: X Name: t|state|object|path|..." and the
            ' text starts with "|".
            Case 0  'ScanFile
                scan = ScanFile(strdata)
                Args.Message.Result = scan.scanStatus
                If scan.scanStatus <> ScanResValue.vseScanResultError Then
                    If scan.alertas > 0 Then
                        For i = 0 To scan.alertas - 1
                            ' The shared alerta field is overwritten for each index, so it only
                            ' describes alert i during this pass.
                            alerta = GetScanAlert(i)

                            retstr.Length = retstr.Capacity - 1
                            For j = 0 To retstr.Length - 1
                                retstr.Chars(j) = vbNullChar
                            Next
                            retnull = GetScanName(i, retstr)
                            retstr.Length = retnull
                            alertpath = retstr.ToString

                            ' Threat codes 0–26 become a "Type: ... Name: " prefix, and the thread
                            ' name fetched next is appended after it.
                            Select Case alerta.ThreadType
                                Case 0
                                    AlertThread = "Type: Ninguno Name: "
                                Case 1
                                    AlertThread = "Type: Virus Name: "

                                Case 2
                                    AlertThread = "Type: Adware Name: "

                                Case 3
                                    AlertThread = "Type: Application Name: "

                                Case 4
                                    AlertThread = "Type: Backdoor Name: "

                                Case 5
                                    AlertThread = "Type: Bomb Name: "

                                Case 6
                                    AlertThread = "Type: BootVirus Name: "

                                Case 7
                                    AlertThread = "Type: Denial of Service Name: "

                                Case 8
                                    AlertThread = "Type: Dialer Name: "

                                Case 9
                                    AlertThread = "Type: Downloader Name: "

                                Case 10
                                    AlertThread = "Type: Exploit Name: "

                                Case 11
                                    AlertThread = "Type: Garbage Name: "

                                Case 12
                                    AlertThread = "Type: Bad Joke Name: "

                                Case 13
                                    AlertThread = "Type: Macro Name: "

                                Case 14
                                    AlertThread = "Type: Mass mailer Name: "

                                Case 15
                                    AlertThread = "Type: MisDisinfectio Name: "

                                Case 16
                                    AlertThread = "Type: Network worm Name: "

                                Case 17
                                    AlertThread = "Type: P2PWorm Name: "

                                Case 18
                                    AlertThread = "Type: Backdoor Proxy Name: "

                                Case 19
                                    AlertThread = "Type: Password Stealer Name: "

                                Case 20
                                    AlertThread = "Type: Remote template Name: "

                                Case 21
                                    AlertThread = "Type: Riskware Name: "

                                Case 22
                                    AlertThread = "Type: Spyware Name: "

                                Case 23
                                    AlertThread = "Type: Virus generation Name: "

                                Case 24
                                    AlertThread = "Type: Trojan Name: "

                                Case 25
                                    AlertThread = "Type: Hidden process Name: "

                                Case 26
                                    AlertThread = "Type: Injected code Name: "

                            End Select

                            retstr.Length = retstr.Capacity - 1
                            For j = 0 To retstr.Length - 1
                                retstr.Chars(j) = vbNullChar
                            Next
                            retnull = GetScanThread(i, retstr)
                            retstr.Length = retnull
                            AlertThread = AlertThread & retstr.ToString

                            ' Pending deletion is reported with the same text as a completed
                            ' deletion. Codes not listed become "Alerta desconocida".
                            Select Case alerta.ScanResult
                                Case ScanRes.vseScanResultNone
                                    alertstate = "Correcto"
                                Case ScanRes.vseScanResultNotScanned
                                    alertstate = "No analizado"
                                Case ScanRes.vseScanResultDamaged
                                    alertstate = "Dañado"
                                Case ScanRes.vseScanResultEncrypted
                                    alertstate = "Encriptado"
                                Case ScanRes.vseScanResultUnsupportedType
                                    alertstate = "No soportado"
                                Case ScanRes.vseScanResultFound
                                    alertstate = "Infectado"
                                Case ScanRes.vseScanResultDisinfected
                                    alertstate = "Desinfectado"
                                Case ScanRes.vseScanResultDeleted
                                    alertstate = "Eliminado"
                                Case ScanRes.vseScanResultPendingDelete
                                    alertstate = "Eliminado"
                                Case ScanRes.vseScanResultDisinfectionFailed
                                    alertstate = "Fallo en desinfección"
                                Case ScanRes.vseScanResultDeleteFailed
                                    alertstate = "Fallo en eliminación"
                                Case ScanRes.vseScanResultDeleteUnsafe
                                    alertstate = "Insegura su eliminación"
                                Case ScanRes.vseScanResultError
                                    alertstate = "Error"
                                Case ScanRes.vseScanResultNoOpen
                                    alertstate = "Sin Acceso"
                                Case Else
                                    alertstate = "Alerta desconocida"

                            End Select
                            Select Case alerta.objecttype
                                Case OBJECT_TYPE_FILE
                                    alertobj = "Archivo"
                                Case OBJECT_TYPE_BOOT_SECTOR
                                    alertobj = "Sector de inicio"
                                Case OBJECT_TYPE_PROCESS
                                    alertobj = "Proceso"
                                Case OBJECT_TYPE_REGISTRY_KEY
                                    alertobj = "Registro"
                                Case OBJECT_TYPE_COOKIE
                                    alertobj = "Cookie"
                                Case OBJECT_TYPE_MIME_MESSAGE
                                    alertobj = "MIME"
                                Case OBJECT_TYPE_STREAM
                                    alertobj = "Cadena de caracteres"

                            End Select

                            ' Each alert adds four "|"-prefixed fields in the order path, type and
                            ' name, state, object.
                            msgresult = msgresult & "|" & alertpath & "|" & AlertThread & "|" & alertstate & "|" & alertobj
                        Next
                    Else
                        msgresult = "Clean"
                    End If
                Else
                    msgresult = "Error"
                End If
            ' alertaProc is a cursor over monitor alerts already returned, and each request hands
            ' back at most one new alert. For example, with alertaProc=2 and AskAlerts=5, alert 3
            ' is returned as "name|Virus|thread" and alertaProc becomes 3. Clients poll repeatedly
            ' to drain the rest. Result always carries AskTotal.
            Case 1 'AskAlarms
                Args.Message.Result = AskTotal()
                contadoralertas = AskAlerts()
                If contadoralertas > alertaProc Then
                    alerta = GetMonitorAlert(alertaProc + 1) 'nombre
                    retstr.Length = retstr.Capacity - 1
                    For j = 0 To retstr.Length - 1
                        retstr.Chars(j) = vbNullChar
                    Next
                    retnull = GetAlertName(alertaProc + 1, retstr)
                    retstr.Length = retnull
                    alertname = retstr.ToString
                    Select Case alerta.ThreadType
                        Case 0
                            AlertThread = "|Ninguno|"
                        Case 1
                            AlertThread = "|Virus|"

                        Case 2
                            AlertThread = "|Adware|"

                        Case 3
                            AlertThread = "|Application|"

                        Case 4
                            AlertThread = "|Backdoor|"

                        Case 5
                            AlertThread = "|Bomb|"

                        Case 6
                            AlertThread = "|BootVirus|"

                        Case 7
                            AlertThread = "|Denial of Service|"

                        Case 8
                            AlertThread = "|Dialer|"

                        Case 9
                            AlertThread = "|Downloader|"

                        Case 10
                            AlertThread = "|Exploit|"

                        Case 11
                            AlertThread = "|Garbage|"

                        Case 12
                            AlertThread = "|Bad Joke|"

                        Case 13
                            AlertThread = "|Macro|"

                        Case 14
                            AlertThread = "|Mass mailer|"

                        Case 15
                            AlertThread = "|MisDisinfectio|"

                        Case 16
                            AlertThread = "|Network worm|"

                        Case 17
                            AlertThread = "|P2PWorm|"

                        Case 18
                            AlertThread = "|Backdoor Proxy|"

                        Case 19
                            AlertThread = "|Password Stealer|"

                        Case 20
                            AlertThread = "|Remote template|"

                        Case 21
                            AlertThread = "|Riskware|"

                        Case 22
                            AlertThread = "|Spyware|"

                        Case 23
                            AlertThread = "|Virus generation|"

                        Case 24
                            AlertThread = "|Trojan|"

                        Case 25
                            AlertThread = "|Hidden process|"

                        Case 26
                            AlertThread = "|Injected code|"


                    End Select
                    retstr.Length = retstr.Capacity - 1
                    For j = 0 To retstr.Length - 1
                        retstr.Chars(j) = vbNullChar
                    Next
                    retnull = GetAlertThread(alertaProc + 1, retstr)
                    retstr.Length = retnull
                    AlertThread = AlertThread & retstr.ToString
                    msgresult = alertname & AlertThread

                    alertaProc = alertaProc + 1
                Else
                    msgresult = ""
                End If
            ' Calls OnStop from inside the handler. exitcom is cleared, so the dispatch loop exits
            ' after this request and the service stops receiving messages.
            Case 2  'DisableRTP
                msgresult = "Stoped"
                OnStop()
            ' Updatingflag stays -1 until UpdateComm_DoWork resets it. A second request while the
            ' worker is busy makes RunWorkerAsync throw and lands in merr.
            Case 3 'UpdatingFlag
                Updatingflag = -1
                UpdateComm.RunWorkerAsync()

            ' Result is 1 with "signatures|0" when the engine is loaded. Otherwise it is 0 with an
            ' empty reply.
            Case 4 'Asksig

                If engineup = 0 Then
                    retnull = 1
                    msgresult = GetSigns() & "|0"
                Else
                    retnull = 0
                End If
                Args.Message.Result = retnull
            ' The engine's digit string is reshaped by position: chars 1–4, 5–6 and 7–8 become
            ' "yyyy/MM/dd", and 9–10 and 11–12 become "HH:mm", followed by "|0". Result is the raw
            ' length, and 0 when the engine is down.
            Case 5 'lastupddate
                If engineup = 0 Then
                    retstr.Length = retstr.Capacity - 1
                    For j = 0 To retstr.Length - 1
                        retstr.Chars(j) = vbNullChar
                    Next
                    retnull = GetLastUpdateW(retstr)
                    retstr.Length = retnull
                    msgresult = retstr.ToString
                    msgresult = Mid(msgresult, 1, 4) & "/" & Mid(msgresult, 5, 2) & "/" & Mid(msgresult, 7, 2) & " " & Mid(msgresult, 9, 2) & ":" & Mid(msgresult, 11, 2) & "|0"
                Else
                    retnull = 0
                End If
                Args.Message.Result = retnull
            ' The request may be "path>suffix", and only the text before the first ">" is scanned.
            ' Pount then becomes a flag: 1 if ">" was found past index 0, else 0. A ">" at index 0
            ' counts as absent.
            Case 6  'quickscan
                Pount = strdata.IndexOf(">")

                If Pount > 0 Then
                    Delim = Left(strdata, Pount)
                    Pount = 1
                Else
                    Delim = strdata
                    Pount = 0
                End If

                Paths = Split(Delim, StrConvert("\"))

                Select Case Args.Message.Param2

                    Case 1 'mode
                        scan = ScanFileAction(Delim, Args.Message.Param2)
                    ' Modes 2 and 3 scan only when the engine has not been unloaded (engineup -1).
                    ' Otherwise the status is -1 and alertas stays 0, so nothing is deleted.
                    Case 2, 3 'mode
                        If engineup <> -1 Then

                            scan = ScanFileAction(Delim, Args.Message.Param2)
                        Else
                            scan.scanStatus = -1
                        End If
                        ' With no ">" suffix, a file still carrying alerts is deleted directly. If
                        ' it survives, it is scheduled for deletion at reboot. The status then
                        ' tells the client which of the two happened.
                        If Pount = 0 Then
                            If scan.scanStatus <> ScanResValue.vseScanResultDeleted And scan.alertas > 0 Then
                                alertpath = Replace(StrConvert(Delim), vbNullChar, "")
                                If My.Computer.FileSystem.FileExists(alertpath) Then
                                    ultradelete(alertpath)
                                End If
                                If My.Computer.FileSystem.FileExists(alertpath) Then
                                    DestroyOnReboot(alertpath)

                                    scan.scanStatus = ScanResValue.OBJECT_STATUS_BOOTDEL
                                Else
                                    scan.scanStatus = ScanResValue.OBJECT_STATUS_ULTRADEL
                                End If
                            End If
                        End If


                End Select
                Args.Message.Result = scan.scanStatus
            ' Param1 is stored in CID. The engine is reloaded only when registration is valid, the
            ' engine is not already up and no load is in progress. Result returns engineup either
            ' way, so 0 means running.
            Case 8 'Start Engine
                CID = Args.Message.Param1


                If Not caduced AndAlso (engineup <> 0 And Not Loadingflag) Then
                    FrmDbg.txtdbg.Text = FrmDbg.txtdbg.Text & "Inicializando" & vbCrLf

                    LoadZone()
                    LoaderSub()
                    If engineup <> 0 Then
                        FrmDbg.txtdbg.Text = FrmDbg.txtdbg.Text & "Motor error:" & engineup & vbCrLf
                    Else
                        FrmDbg.txtdbg.Text = FrmDbg.txtdbg.Text & "Motor Reinicializado" & vbCrLf
                        If ActMonitor = 1 And Not caduced Then
                            FrmDbg.txtdbg.Text = FrmDbg.txtdbg.Text & "Monitor Reinicializado" & vbCrLf
                            LoadZone()
                            ' The IsBusy guard matters because RunWorkerAsync on a running worker
                            ' throws.
                            If Not Monitor.IsBusy Then Monitor.RunWorkerAsync()
                        End If
                    End If
                End If
                Args.Message.Result = engineup
            Case 9 'Stop engine
                Unloadengines()
            ' With Param1=1, the engine is reloaded, after unloading monitor and engine if it was
            ' up. Any other value only unloads the monitor. In both cases the monitor restart is
            ' left to TimerRLoad, which waits until the old Monitor worker has actually finished.
            Case 10
                If Args.Message.Param1 = 1 Then
                    If engineup = 0 Then
                        UnLoadMonitor()
                        Unloadengines()
                    End If
                    LoaderSub()
                    If engineup <> 0 Then
                        FrmDbg.txtdbg.Text = FrmDbg.txtdbg.Text & "Load engine error:" & engineup & vbCrLf
                    Else
                        TimerRLoad.Enabled = True
                    End If
                Else
                    UnLoadMonitor()
                    TimerRLoad.Enabled = True
                End If

                Args.Message.Result = engineup
            Case 11
                If Args.Message.Param1 = 1 Then
                    HoldService()
                Else
                    HoldService()
                End If
            ' After SetArchives applies ArchiveScan, the monitor is started if it is idle and
            ' allowed to run, or stopped if it is running and ActMonitor is now 0.
            Case 14                  'SetArchives
                retnull = SetArchives(ArchiveScan)
                If Not Monitor.IsBusy Then
                    If ActMonitor = 1 And Not caduced Then
                        LoadZone()
                        Monitor.RunWorkerAsync()
                    End If

                Else
                    If ActMonitor = 0 Then
                        UnLoadMonitor()

                    End If
                End If

            ' Param1=0 overwrites the zone store. Any other value appends to it and also adds the
            ' entry to the in-memory list.
            Case 15  'Set Zone
                If Args.Message.Param1 = 0 Then
                    Args.Message.Result = WriteZone(strdata)
                Else
                    Args.Message.Result = WriteZoneAppend(strdata)
                    AddListZone(strdata)
                End If

            Case 16      ' Set Value of GUID in the memory instance
                Args.Message.Result = SetGUIID(Args.Message.Param1)

            ' Needs at least two "&"-separated fields, and only the first two reach AddEvent.
            ' Shorter input is silently ignored.
            Case 17      ' Add evento to LogBook
                Paths = Split(strdata, "&")
                ' Paths(0) = Mensaje   Paths(1) = Evento   Paths(2) = Severidad  Paths(3) = Modulo
                If UBound(Paths) >= 1 Then
                    AddEvent(Paths(0), Paths(1))
                End If
            ' Applies the settings now and then persists them to NSF.cnf, so that OnStart restores
            ' them on the next start.
            Case 18      ' RefreshConf  
                RefreshConf(strdata)
                writeConf()
            ' Blocks this handler while writereg waits for the activation server. The reply text
            ' is filled only when Result is 2.
            Case 19      ' Verifica reg
                Args.Message.Result = writereg(strdata)
                If Args.Message.Result = 2 Then
                    msgresult = "¡Activación " & NoActiv & " hecha corectamente!"
                End If

            ' Expects at least three "|" fields, with the file path in the second. Deletion
            ' happens only if that path resolves inside the quarantine folder. Result is 1 when
            ' the file is gone afterwards, and 0 otherwise.
            Case 20      'Verifica Cuarentena
                Paths = Split(strdata, "|")
                If UBound(Paths) >= 2 AndAlso IsInQuarantineFolder(Paths(1)) Then
                    ultradelete(Paths(1))
                    If My.Computer.FileSystem.FileExists(Paths(1)) Then
                        Args.Message.Result = 0
                    Else
                        Args.Message.Result = 1
                    End If
                Else
                    Args.Message.Result = 0
                End If

            ' No action, so the reply is empty.
            Case 21 'Send result Of Scan

            Case 22 'IsEngineUP
                Args.Message.Result = engineup
            Case 30
                writeCnfWdns(strdata)
            Case 31
                writeLastScan(strdata)

        End Select
        ' The reply is encoded with the system default code page, while requests are read as
        ' UTF-16, so clients must decode the two differently. DataSize must match the byte count.
        Dim msg() As Byte = System.Text.Encoding.Default.GetBytes(msgresult)
        Args.Message.Data = msg
        Args.Message.DataSize = Args.Message.Data.GetLength(0)
        Args.Handled = True
        Exit Sub
' On error the request is only logged, and Handled is left False.
merr:   FrmDbg.txtdbg.Text = FrmDbg.txtdbg.Text & "Error en " & Args.Message.MsgCode & vbCrLf
        PrintDebug("Error en " & Args.Message.MsgCode & vbCrLf)

    End Sub

    ''' <summary>
    ''' The quarantine directory is the program folder combined with QuarenteneFolder, resolved by
    ''' GetFullPath. A trailing separator is added so that the prefix test matches only at a folder
    ''' boundary: base "...\Q\" does not match "...\QX\file". Resolving filePath first collapses
    ''' ".." segments before the comparison, and case is ignored.
    ''' </summary>
    Private Function IsInQuarantineFolder(ByVal filePath As String) As Boolean
        Dim baseDir As String = System.IO.Path.GetFullPath(System.IO.Path.Combine(My.Application.Info.DirectoryPath, QuarenteneFolder))
        If Not baseDir.EndsWith(System.IO.Path.DirectorySeparatorChar.ToString()) Then
            baseDir = baseDir & System.IO.Path.DirectorySeparatorChar
        End If
        Return System.IO.Path.GetFullPath(filePath).StartsWith(baseDir, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' Acts only on a loaded engine. Setting engineup to -1 is what the case 6 and case 8 checks
    ''' read as "unloaded".
    ''' </summary>
    Private Sub Unloadengines()
        If engineup = 0 Then
            UnLoadEngine()
            engineup = -1
            FrmDbg.txtdbg.Text = FrmDbg.txtdbg.Text & "EngineA detenido" & vbCrLf
        End If
    End Sub

    ''' <summary>
    ''' Overwrites NSF.cnf with one encrypted Name=value per line. OnStart feeds the lines to
    ''' RefreshConf in order, so if a key appears twice, its last line wins.
    ''' </summary>
    Private Sub writeConf()
        Dim Archivo As Integer

        Archivo = FreeFile()
        FileOpen(Archivo, My.Application.Info.DirectoryPath & "\NSF.cnf", OpenMode.Output)
        PrintLine(Archivo, encripto("ArchiveScan=" & ArchiveScan))
        PrintLine(Archivo, encripto("MailboxScan=" & MailboxScan))
        PrintLine(Archivo, encripto("PacketScan=" & PacketScan))
        PrintLine(Archivo, encripto("DeepScan=" & DeepScan))
        PrintLine(Archivo, encripto("DatabaseSource=" & DatabaseSource))
        PrintLine(Archivo, encripto("UpdateFrom=" & UpdateFrom))
        PrintLine(Archivo, encripto("OtherLocation=" & OtherLocation))
        PrintLine(Archivo, encripto("AutomaticUpdade=" & AutomaticUpdade))
        PrintLine(Archivo, encripto("UpdateFrom=" & UpdateFrom))
        PrintLine(Archivo, encripto("UpdateProxy=" & UpdateProxy))
        PrintLine(Archivo, encripto("IPProxy=" & IPProxy))
        PrintLine(Archivo, encripto("PortProxy=" & PortProxy))
        PrintLine(Archivo, encripto("DomainProxy=" & DomainProxy))
        PrintLine(Archivo, encripto("UserNameProxy=" & UserNameProxy))
        PrintLine(Archivo, encripto("PasswordProxy=" & PasswordProxy))
        PrintLine(Archivo, encripto("QuarenteneFolder=" & QuarenteneFolder))
        PrintLine(Archivo, encripto("DeleteFilesAfter=" & DeleteFilesAfter))
        PrintLine(Archivo, encripto("diadeSemana=" & diadeSemana))
        PrintLine(Archivo, encripto("diadelmes=" & diadelmes))
        PrintLine(Archivo, encripto("hora=" & hora))
        PrintLine(Archivo, encripto("planificador=" & planificador))
        PrintLine(Archivo, encripto("ActMonitor=" & ActMonitor))
        PrintLine(Archivo, encripto("NotTryClean=" & NotTryClean))
        PrintLine(Archivo, encripto("NotUpdates=" & NotUpdates))
        PrintLine(Archivo, encripto("RealtimeType=" & RealtimeType))
        PrintLine(Archivo, encripto("OndemmandType=" & OndemmandType))
        PrintLine(Archivo, encripto("HiddeRiskBar=" & HiddeRiskBar))
        FileClose(Archivo)
    End Sub

    ' Lee el texto de configuración del GUI, "Nombre=valor" separados por "|", en las mismas
    ' variables que writeConf guarda; los nombres que no conoce se ignoran.
    Private Sub RefreshConf(ByVal strdata As String)
        ' t>1 skips entries with no "=" or an empty name. Val parses a leading number and gives 0
        ' otherwise. For example, "ActMonitor=1|DeepScan=abc" sets ActMonitor to 1 and DeepScan to
        ' 0.
        Dim t As Integer, Varx As String, strline As String
        For Each strline In Split(strdata, "|")
            t = InStr(1, strline, "=", CompareMethod.Text)
            If t > 1 Then
                Varx = strline.Substring(t)
                Select Case strline.Substring(0, t - 1)
                    Case "ArchiveScan" : ArchiveScan = Val(Varx)
                    Case "MailboxScan" : MailboxScan = Val(Varx)
                    Case "PacketScan" : PacketScan = Val(Varx)
                    Case "DeepScan" : DeepScan = Val(Varx)
                    Case "DatabaseSource" : DatabaseSource = Varx
                    Case "UpdateFrom" : UpdateFrom = Varx
                    Case "OtherLocation" : OtherLocation = Varx
                    Case "AutomaticUpdade" : AutomaticUpdade = Val(Varx)
                    Case "UpdateProxy" : UpdateProxy = Val(Varx)
                    Case "IPProxy" : IPProxy = Varx
                    Case "PortProxy" : PortProxy = Varx
                    Case "DomainProxy" : DomainProxy = Varx
                    Case "UserNameProxy" : UserNameProxy = Varx
                    Case "PasswordProxy" : PasswordProxy = Varx
                    Case "QuarenteneFolder" : QuarenteneFolder = Varx
                    Case "DeleteFilesAfter" : DeleteFilesAfter = Val(Varx)
                    Case "diadeSemana" : diadeSemana = Varx
                    Case "diadelmes" : diadelmes = Val(Varx)
                    Case "hora" : hora = Varx
                    Case "planificador" : planificador = Val(Varx)
                    Case "ActMonitor" : ActMonitor = Val(Varx)
                    Case "NotTryClean" : NotTryClean = Val(Varx)
                    Case "NotUpdates" : NotUpdates = Val(Varx)
                    Case "RealtimeType" : RealtimeType = Val(Varx)
                    Case "OndemmandType" : OndemmandType = Val(Varx)
                    Case "HiddeRiskBar" : HiddeRiskBar = Val(Varx)
                End Select
            End If
        Next
    End Sub

    ' Activación: manda los datos del GUI al servidor de activación (ActivServer:ActivPort) por
    ' Sckt y espera su respuesta hasta que TimerConnect vence. Devuelve 0 si no hubo respuesta y 1
    ' si el servidor la rechazó; este programa no tiene aquí otra respuesta ni escribe registro.
    Private Function writereg(ByVal strdata As String) As Integer
        ' Both flags are reset before connecting so that a reply or disconnect from an earlier
        ' call is not read as this one's.
        RegRes = 0
        waitvar = True
        Sckt = New SocketCliente
        If Sckt.Conectar(ActivServer, ActivPort) Then
            TimerConnect.Enabled = True
            Sckt.Enviar(strdata)
            ' The wait ends on the first of three events: data arriving (DatosRecibidos), a
            ' disconnect (Desconectado), or TimerConnect elapsing and disabling itself.
            Do While waitvar And TimerConnect.Enabled
                Sleep(50)
            Loop
            TimerConnect.Enabled = False
            Sckt.Cerrar()
        End If
        ' Releasing the client detaches its WithEvents handlers, so a late event cannot change
        ' RegRes after the result is returned.
        Sckt = Nothing
        writereg = RegRes
    End Function

    Private Sub Sckt_DatosRecibidos(ByVal datos As String) Handles Sckt.DatosRecibidos
        FrmDbg.txtdbg.Text = FrmDbg.txtdbg.Text & "Activación: " & datos & vbCrLf
        ' Any received text sets RegRes to 1 and ends writereg's wait.
        RegRes = 1
        waitvar = False
    End Sub

    Private Sub Sckt_Desconectado() Handles Sckt.Desconectado
        waitvar = False
    End Sub

    ' Detiene la protección en tiempo real (el monitor) y marca el servicio en pausa.
    Private Sub HoldService()
        ' flagpaused is set even when the monitor was not running, and the engine stays loaded.
        flagpaused = True
        If Monitor.IsBusy Then
            UnLoadMonitor()
        End If
        FrmDbg.txtdbg.Text = FrmDbg.txtdbg.Text & "Monitor en pausa" & vbCrLf
    End Sub

    Private Sub TimerConnect_Tick(ByVal sender As Object, ByVal e As System.EventArgs)
        TimerConnect.Enabled = False

    End Sub

    ''' <summary>
    ''' Updatingflag is cleared after UPDSub returns whatever the outcome, because UPDSub handles
    ''' its own errors.
    ''' </summary>
    Private Sub UpdateComm_DoWork(ByVal sender As System.Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles UpdateComm.DoWork
        UpdOnRowError = 0
        UPDSub()
        Updatingflag = 0
    End Sub

    ' Actualiza las firmas desde UpdateFrom y OtherLocation con Update del motor (UpdateA), que
    ' las instala en la carpeta del programa y recarga; el avance va a la ventana de depuración.
    ' UpdateError queda en 0 si se actualizó, o en el código de error del motor (-1 si falló la
    ' llamada misma).
    Private Sub UPDSub()
        Dim res As Integer
        On Error GoTo upderr
        FrmDbg.txtdbg.Text = FrmDbg.txtdbg.Text & multilanguage("Comenzando actualización") & vbCrLf
        If engineup <> 0 Then
            UpdateError = 4
            FrmDbg.txtdbg.Text = FrmDbg.txtdbg.Text & multilanguage("Servicio no inicializado") & vbCrLf
            Exit Sub
        End If
        FrmDbg.txtdbg.Text = FrmDbg.txtdbg.Text & multilanguage("Buscando actualizaciones") & vbCrLf
        ' Appending "" turns a Nothing setting into an empty string before the native call.
        res = UpdateA(UpdateFrom & "", OtherLocation & "")
        UpdateError = res
        Select Case res
            Case 0
                FrmDbg.txtdbg.Text = FrmDbg.txtdbg.Text & multilanguage("Firmas actualizadas") & vbCrLf
                FrmDbg.txtdbg.Text = FrmDbg.txtdbg.Text & multilanguage("Actualización finalizada") & vbCrLf
            Case 1
                FrmDbg.txtdbg.Text = FrmDbg.txtdbg.Text & multilanguage("Ubicación de actualización inválida") & vbCrLf
            Case 3
                FrmDbg.txtdbg.Text = FrmDbg.txtdbg.Text & multilanguage("Error de escritura verifica su carpeta local") & vbCrLf
            Case 4
                FrmDbg.txtdbg.Text = FrmDbg.txtdbg.Text & multilanguage("Servicio no inicializado") & vbCrLf
            Case Else
                FrmDbg.txtdbg.Text = FrmDbg.txtdbg.Text & multilanguage("Error en actualización, verifique su configuración") & vbCrLf
        End Select
        Exit Sub
upderr:
        UpdateError = -1
        FrmDbg.txtdbg.Text = FrmDbg.txtdbg.Text & multilanguage("Error en actualización ") & vbCrLf
    End Sub

    Private Sub TimerRLoad_Tick(ByVal sender As Object, ByVal e As System.EventArgs)
        If Not Monitor.IsBusy Then
            TimerRLoad.Enabled = False
            If ActMonitor = 1 And Not caduced Then
                LoadZone()
                Monitor.RunWorkerAsync()
            End If
        End If

    End Sub

    ''' <summary>
    ''' Acts as a one-shot timeout: disabling the timer here is what ends writereg's wait loop.
    ''' </summary>
    Private Sub TimerConnect_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles TimerConnect.Elapsed
        TimerConnect.Enabled = False
    End Sub

    ''' <summary>
    ''' Retries on every interval until the old Monitor worker is idle, then disables itself and
    ''' restarts the monitor only if it is enabled and registration is valid.
    ''' </summary>
    Private Sub TimerRLoad_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles TimerRLoad.Elapsed

        If Not Monitor.IsBusy Then
            TimerRLoad.Enabled = False
            If ActMonitor = 1 And Not caduced Then
                LoadZone()
                Monitor.RunWorkerAsync()
            End If
        End If

    End Sub

    Private Sub NavService_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Disposed

    End Sub

    ''' <summary>
    ''' Launches Patchme.exe at most once per 12 hours while online. For example, a last run 10
    ''' hours ago does nothing, while 13 hours ago triggers it.
    ''' </summary>
    Private Sub TimerPatch_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles TimerPatch.Elapsed
        Dim PatchDate As DateTime, Patch As Integer
        Dim dwState As Integer ' connection state.
        ' Slices "dd/MM/yyyy HH:mm" by position: day 0–1, month 3–4, year 6–9, hour 11–12, minute
        ' 14–15. The substrings are converted to Integer implicitly.
        PatchDate = New DateTime(LastPatch.Substring(6, 4), LastPatch.Substring(3, 2), LastPatch.Substring(0, 2), LastPatch.Substring(11, 2), LastPatch.Substring(14, 2), 0)
        If InternetGetConnectedState(dwState, 0) Then
            FrmDbg.txtdbg.Text = FrmDbg.txtdbg.Text & "Patchme " & PatchDate.ToString & vbCrLf
            If DateDiff(DateInterval.Hour, PatchDate, Now) > 12 Then
                FrmDbg.txtdbg.Text = FrmDbg.txtdbg.Text & "Patchme Internet" & vbCrLf
                Patch = FreeFile()
                ' The new time is written to PatchMe.log before the patcher starts, so the next
                ' elapse within 12 hours, even after a restart, does not launch it again.
                LastPatch = Format(Now, "dd/MM/yyyy HH:mm")
                FileOpen(Patch, My.Application.Info.DirectoryPath & "\PatchMe.log", OpenMode.Output)
                Print(Patch, LastPatch)

                FileClose(Patch) : FrmDbg.txtdbg.Text = FrmDbg.txtdbg.Text & "Patchme trig" & vbCrLf
                Dim patchActs As Process = New Process
                With patchActs
                    .StartInfo.FileName = My.Application.Info.DirectoryPath & "\Patchme.exe"
                    .Start()
                End With
            End If
        End If

    End Sub

    ' Registro: vigente sólo con número de serie y contraseña, y con la fecha de hoy entre
    ' fechainicio y fechafinal (dd/MM/yyyy); si no, caduced y el servicio sigue sin registro.
    Private Sub TimerReg_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles TimerReg.Elapsed
        Dim FechaI As DateTime, FechaF As DateTime
        ' Starting from True means missing or unparsable data counts as expired. Both
        ' TryParseExact calls run, because And does not short-circuit.
        caduced = True
        If NoSerie <> "" And PassPhrase <> "" Then
            If DateTime.TryParseExact(fechainicio, "dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, FechaI) And DateTime.TryParseExact(fechafinal, "dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, FechaF) Then
                ' FechaF is midnight of the final day, so adding a day keeps the whole final day
                ' valid. For example, 23:00 on the final day is still current.
                caduced = Now < FechaI Or Now > FechaF.AddDays(1)
            End If
        End If
        ' On expiry only the monitor is stopped. The engine stays loaded and can still serve
        ' on-demand requests.
        If caduced And Monitor.IsBusy Then
            UnLoadMonitor()
        End If
    End Sub


End Class
