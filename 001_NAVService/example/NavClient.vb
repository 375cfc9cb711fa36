Imports MsgConnect

''' <summary>
''' Plays the GUI's part for one command: opens the GUI's messenger (PELDEVIOServer, queue
''' PELDEVIOServerQueue) in this session, sends the command to the running service over MMF and
''' prints the reply's Result and Data.
''' Usage: NavClient code [Param1 [Param2 [data]]]
''' </summary>
Module NavClient
    Declare Function GetCurrentProcessId Lib "kernel32" () As Integer
    Declare Function ProcessIdToSessionId Lib "kernel32.dll" (ByVal dwProcessId As Integer, ByRef pSessionId As Integer) As Integer

    Function Main(ByVal args() As String) As Integer
        Dim Messenger As New MCMessenger
        Dim Queue As New MCQueue
        Dim Transport As New MCMMFTransport
        Dim Msg As MCMessage
        Dim SID, Res As Integer
        Dim Replied As Boolean

        If args.Length < 1 Then
            Console.WriteLine("Usage: NavClient code [Param1 [Param2 [data]]]")
            Return 2
        End If
        ProcessIdToSessionId(GetCurrentProcessId(), SID)

        Queue.QueueName = "PELDEVIOServerQueue"
        Queue.Messenger = Messenger
        Transport.Messenger = Messenger
        Transport.MessengerName = "Session\" & SID & "\PELDEVIOServer"
        Transport.Active = True

        Msg = MCMessenger.CreateMessageFromText(CInt(args(0)), If(args.Length > 1, CInt(args(1)), 0), If(args.Length > 2, CInt(args(2)), 0), If(args.Length > 3, args(3), ""), System.Text.Encoding.Unicode, True)
        Try
            Replied = Messenger.SendMessageTimeout("MMF:Session\" & SID & "\PELDEVIOService|PELDEVIOServiceQueue", Msg, 30000, False, Nothing, Res)
        Catch ex As MCError
            Console.WriteLine("MCError " & ex.ErrorCode & ": " & ex.Message)
            Return 1
        Finally
            Transport.Active = False
        End Try
        If Not Replied Then
            Console.WriteLine("No reply from the service")
            Return 1
        End If
        Console.WriteLine("Result: " & Msg.Result)
        Console.WriteLine("Data: " & If(Msg.DataSize > 0, System.Text.Encoding.Default.GetString(Msg.Data, 0, Msg.DataSize), ""))
        Return 0
    End Function
End Module
