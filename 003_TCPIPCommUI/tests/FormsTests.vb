Imports System.IO
Imports System.Net.Sockets
Imports TcpIpComLogic
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The windows, shown under Xvfb and worked through their buttons as a user works them.
''' </summary>
Public Class FormsTests
    ' SMGRClient takes its file names from the folder of the entry assembly.
    Private Shared ReadOnly SmgrId As String = New FileInfo(Reflection.Assembly.GetEntryAssembly().Location).Directory.Name.ToLower()

    ''' <summary>
    ''' Polls the condition on the calling UI thread and pumps its message queue between checks, so
    ''' events the form raises keep being handled while a test waits; it throws TimeoutException
    ''' once the deadline passes, 15 seconds unless given.
    ''' </summary>
    Private Shared Sub WaitFor(ByVal condition As Func(Of Boolean), Optional ByVal seconds As Integer = 15)
        Dim until As DateTime = Now.AddSeconds(seconds)
        Do Until condition()
            ' The deadline is checked only after the condition has come back false, so a condition
            ' that turns true just at the deadline still passes.
            If Now > until Then Throw New TimeoutException()
            ' Pumped as often as a running program's message loop, so its events meet the server's threads.
            Application.DoEvents()
            ' A one-millisecond pause keeps the wait loop from holding a core at full load between
            ' pumps.
            Threading.Thread.Sleep(1)
        Loop
    End Sub

    ''' <summary>
    ''' Shows a server window that ConfigFactory points at a free port, started at start-up, and at
    ''' a new service manager folder with its INI file.
    ''' </summary>
    Private Shared Function ShowServerWindow(ByRef port As Integer, ByRef services As String) As frmTCPServer
        Dim frm As New frmTCPServer
        ' The "N" format gives 32 hex digits without dashes, so each window gets its own empty
        ' temp folder and tests cannot see each other's files.
        Dim netDomain As String = Path.Combine(Path.GetTempPath(), "smgr-" & Guid.NewGuid().ToString("N")) & "/"
        ' The services folder is the net domain, then SERVICES, then the lower-cased machine name;
        ' the .i.txt, .s.txt and .c.txt files for this program are read and written there.
        services = Path.Combine(netDomain, "SERVICES", Environment.MachineName.ToLower())
        Directory.CreateDirectory(services)
        File.WriteAllText(Path.Combine(services, SmgrId & ".i.txt"), "[Service]" & vbLf)
        ' The port comes from ProtocolClient.FreePort and is passed back through ByRef, so the
        ' test can connect to the same listener.
        port = ProtocolClient.FreePort()
        ' All settings are written before Show, so they are already in place when the window
        ' starts up.
        Dim settings As SortedList(Of String, String) = ConfigFactory.GetInstance.GetAllProperties
        settings("LISTENER ADDRESS") = "127.0.0.1"
        settings("LISTENER PORT") = port.ToString
        settings("START LISTENER AT STARTUP") = "yes"
        settings("SERVICE QUERY INTERVAL") = "100"
        settings("NET DOMAIN") = netDomain
        frm.Show()
        Return frm
    End Function

    <Fact>
    Public Sub ServerWindowListensAtStartAndStopClosesTheListener()
        Dim port As Integer, services As String = Nothing
        Dim frm As frmTCPServer = ShowServerWindow(port, services)
        Try
            Using client As New ProtocolClient(port)
                ' The pattern is anchored at both ends, so the reply must be exactly one
                ' FUNCTION_ID element with its number.
                Assert.Matches("^<FUNCTION_ID>\d+</FUNCTION_ID>$", client.Request(FunctionIdRequest, FunctionIdReturnEnd))
            End Using
            frm.btnStop.PerformClick()
            WaitFor(Function() frm.txtEvents.Text.Contains("Listener closed"))
            Assert.Contains("stopped, clients: 0", frm.lblStatus.Text)
            ' Once the listener is closed, nothing accepts on the port, so opening a client there
            ' must raise a SocketException.
            Assert.ThrowsAny(Of SocketException)(Function() New ProtocolClient(port))
        Finally
            frm.Close()
        End Try
    End Sub

    <Fact>
    Public Sub ServerWindowShowsClientLogMessages()
        Dim port As Integer, services As String = Nothing
        Dim frm As frmTCPServer = ShowServerWindow(port, services)
        Try
            Using client As New ProtocolClient(port)
                client.CallFunction("LOGMESSAGE", "APP_ID", "till7", "LOG_DATE", "20261215", "LOG_TIME", "093000", "LOG_TYPE", "INFO", "LOG_MSG", "drawer opened")
            End Using
            WaitFor(Function() frm.txtEvents.Text.Contains("Message: drawer opened"))
            ' The log date 20261215 and time 093000 sent above appear as 15/12/2026 09:30:00.
            Assert.Contains("Event date: 15/12/2026 09:30:00; Received date: ", frm.txtEvents.Text)
            Assert.Contains("App Id: till7; Log Type: INFO; Message: drawer opened", frm.txtEvents.Text)
            Assert.Contains("Call processed: ", frm.txtEvents.Text)
        Finally
            frm.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Four clients at once, each call on its own connection, while the window shows every event.
    ''' </summary>
    <Fact>
    Public Sub ServerWindowAnswersFourClientsAtOnce()
        Dim port As Integer, services As String = Nothing
        Dim frm As frmTCPServer = ShowServerWindow(port, services)
        Try
            ' Four tasks each make 30 calls, every call on a new connection, which gives 4 × 30 =
            ' 120 calls in all.
            Dim clients As Task() = Enumerable.Range(1, 4).Select(Function(c) Task.Run(
                Sub()
                    For i As Integer = 1 To 30
                        Using client As New ProtocolClient(port)
                            Assert.Contains("ERR_FUNCTION_NOT_FOUND", client.CallFunction("NOSUCHFUNC"))
                        End Using
                    Next
                End Sub)).ToArray
            ' The tasks are awaited through WaitFor so the UI thread keeps pumping messages while
            ' they run; Task.WaitAll then returns at once and only rethrows any assertion that
            ' failed inside a task.
            WaitFor(Function() clients.All(Function(t) t.IsCompleted), 60)
            Task.WaitAll(clients)
            ' Exactly 120 "Reply sent: " lines means every one of the 4 × 30 calls was answered
            ' and shown.
            WaitFor(Function() Text.RegularExpressions.Regex.Matches(frm.txtEvents.Text, "Reply sent: ").Count = 120, 60)
        Finally
            frm.Close()
        End Try
    End Sub

    <Fact>
    Public Sub ServiceManagerStopClosesTheServerWindow()
        Dim port As Integer, services As String = Nothing
        Dim frm As frmTCPServer = ShowServerWindow(port, services)
        ' The second line of the .s.txt status file holds the run state.
        Assert.Equal("RUNNING", File.ReadAllLines(Path.Combine(services, SmgrId & ".s.txt"))(1))
        ' Writing STOP into the .c.txt command file is the request to stop; the window then closes
        ' itself, so this test has no Finally that closes it.
        File.WriteAllText(Path.Combine(services, SmgrId & ".c.txt"), "STOP" & vbLf)
        WaitFor(Function() frm.IsDisposed)
        Assert.Equal("STOPPED", File.ReadAllLines(Path.Combine(services, SmgrId & ".s.txt"))(1))
        Assert.ThrowsAny(Of SocketException)(Function() New ProtocolClient(port))
    End Sub

    <Fact>
    Public Sub ClientWindowSendsAndShowsTheReply()
        Dim port As Integer = ProtocolClient.FreePort()
        ' The client window is tested against a bare TCPIPListener, with no server window.
        Dim listener As New TCPIPListener("127.0.0.1", port)
        Dim frm As New frmTCPClient
        listener.StartListener()
        Try
            frm.Show()
            frm.txtPort.Text = port.ToString
            frm.btnConnect.PerformClick()
            frm.txtSend.Text = FunctionIdRequest
            frm.btnSend.PerformClick()
            WaitFor(Function() frm.txtResponse.Text.Contains(FunctionIdReturnEnd))
            Assert.Matches("^<FUNCTION_ID>\d+</FUNCTION_ID>", frm.txtResponse.Text)
            frm.btnDisconnect.PerformClick()
            ' A client count of 0 on the listener confirms that Disconnect really closed the
            ' connection.
            WaitFor(Function() listener.GetTotalClients = 0)
        Finally
            frm.Close()
            listener.StopListener()
        End Try
    End Sub

    ''' <summary>
    ''' The test window's own server and client 1 use 127.0.0.1:3000.
    ''' </summary>
    <Fact>
    Public Sub TestWindowClientOneSendsAndShowsTheReply()
        ' frmMain's server and client 1 use the fixed port 3000, so this test needs that port
        ' free.
        Dim frm As New frmMain
        Try
            frm.Show()
            frm.btnStart.PerformClick()
            frm.btnCli1Start.PerformClick()
            frm.txtCli1Send.Text = FunctionIdRequest
            frm.btnCli1Send.PerformClick()
            WaitFor(Function() frm.txtCli1Response.Text.Contains(FunctionIdReturnEnd))
            Assert.Matches("^<FUNCTION_ID>\d+</FUNCTION_ID>", frm.txtCli1Response.Text)

            ' Two replies that come while the window is busy are both shown.
            frm.btnCli1Send.PerformClick()
            ' The pause lets each reply arrive while the window is handling other work; with the
            ' first reply, three replies in all must be shown.
            Threading.Thread.Sleep(300)
            frm.btnCli1Send.PerformClick()
            Threading.Thread.Sleep(300)
            WaitFor(Function() Text.RegularExpressions.Regex.Matches(frm.txtCli1Response.Text, "<FUNCTION_ID>\d+</FUNCTION_ID>").Count = 3)

            ' The server closing client 1 closes it too, and Client1 Start connects again.
            Dim client1 As TcpClient = CType(GetType(frmMain).GetField("prvCli1", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(frm), TcpClient)
            ' Stopping the server closes client 1 from its side; the test then waits up to 5
            ' seconds for the held TcpClient to report that it is no longer connected.
            frm.btnStop.PerformClick()
            frm.btnStart.PerformClick()
            WaitFor(Function() Not client1.Connected, 5)
            frm.btnCli1Start.PerformClick()
            frm.btnCli1Send.PerformClick()
            ' A fourth reply proves that Client1 Start connected again after the server restarted.
            WaitFor(Function() Text.RegularExpressions.Regex.Matches(frm.txtCli1Response.Text, "<FUNCTION_ID>\d+</FUNCTION_ID>").Count = 4)
            frm.btnCli1Stop.PerformClick()
        Finally
            ' Stopping in Finally frees port 3000 even if an assertion failed, so later tests can
            ' start on it.
            frm.btnStop.PerformClick()
            frm.Close()
        End Try
    End Sub
End Class
