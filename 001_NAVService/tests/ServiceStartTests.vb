Imports System.Reflection
Imports MsgConnect

' The service's tests share one process-wide state (the modules, the messenger names), so they
' run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts the service as mono-service does: constructs NavService and calls its protected
''' OnStart, then talks to it over MMF as the GUI does, and stops it with OnStop.
''' </summary>
Public Class ServiceStartTests

    Private Shared Sub CallProtected(ByVal Svc As NavService, ByVal Name As String, ByVal ParamArray Args() As Object)
        GetType(NavService).GetMethod(Name, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Svc, Args)
    End Sub

    Private Shared Function Dispatching(ByVal Svc As NavService) As Boolean
        Dim Worker As System.ComponentModel.BackgroundWorker
        Worker = GetType(NavService).GetProperty("ComDipatch", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Svc)
        Return Worker.IsBusy
    End Function

    <Fact>
    Public Sub OnStartTakesACommandOverMMFAndOnStopEndsDispatchAndFreesTheName()
        Dim Svc As New NavService
        Dim Messenger As New MCMessenger
        Dim Queue As New MCQueue
        Dim Transport As New MCMMFTransport
        Dim Again As New MCMMFTransport
        Dim Msg As MCMessage
        Dim Res As Integer
        Dim ServiceName As String, Session As String
        Dim Waited As Integer

        ' The service's constructor makes its debug form, which leaves a Windows Forms context on
        ' this thread; nothing pumps it here, so the workers report their end to the thread pool.
        Threading.SynchronizationContext.SetSynchronizationContext(New Threading.SynchronizationContext)
        CallProtected(Svc, "OnStart", New Object() {New String() {}})
        Try
            ServiceName = Svc.Transport.MessengerName
            Session = ServiceName.Substring(0, ServiceName.LastIndexOf("\"))
            Assert.Equal("Session\", Session.Substring(0, 8))
            Assert.True(Svc.Transport.Active)
            Assert.True(Dispatching(Svc))

            ' The GUI's messenger, as the example client opens it.
            Queue.QueueName = "PELDEVIOServerQueue"
            Queue.Messenger = Messenger
            Transport.Messenger = Messenger
            Transport.MessengerName = Session & "\PELDEVIOServer"
            Transport.Active = True

            ' Message 15 with Param1 0 (Set Zone): the handler answers WriteZone's 1.
            Msg = MCMessenger.CreateMessageFromText(15, 0, 0, "/tmp/zona", System.Text.Encoding.Unicode, True)
            Assert.True(Messenger.SendMessageTimeout("MMF:" & ServiceName & "|" & Svc.Queue.QueueName, Msg, 20000, False, Nothing, Res))
            Assert.Equal(1, Res)
            Assert.Equal(1, Msg.Result)
            Transport.Active = False
        Finally
            CallProtected(Svc, "OnStop")
        End Try

        Do While Dispatching(Svc) And Waited < 5000
            Threading.Thread.Sleep(50)
            Waited = Waited + 50
        Loop
        Assert.False(Dispatching(Svc))
        Assert.False(Svc.Transport.Active)

        ' The name is free again: another transport can take it.
        Again.MessengerName = ServiceName
        Again.Active = True
        Assert.True(Again.Active)
        Again.Active = False
    End Sub

End Class
