Imports TcpIpComLogic
Imports SYDAZA.SMGR

''' <summary>
''' The start form, the server window. At load it sets the Exchange engine as FunctionsProcessor's
''' engine, listens on ConfigFactory's address and port (at once when START LISTENER AT STARTUP
''' says so) and reports to the service manager; a STOP command from it closes the window.
''' </summary>
Public Class frmTCPServer
    ''' <summary>
    ''' WithEvents lets the Handles clauses below receive the listener's events; the listener is
    ''' created in Load from the configured address and port.
    ''' </summary>
    Private WithEvents prvListener As TCPIPListener
    ''' <summary>
    ''' The shared log handler; its LogMessageArrived events are shown in the events box.
    ''' </summary>
    Private WithEvents prvLogsHandler As LogsHandlerEngine

    Private Sub frmTCPServer_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim config As ConfigFactory = ConfigFactory.GetInstance

        ' The engine is set before the listener is created or started, so the first call received
        ' already reaches it.
        FunctionsProcessor.GetInstance().ProcessorEngine = New ExchangeFunctionProcessorEngine
        prvLogsHandler = LogsHandlerEngine.GetInstance
        prvListener = New TCPIPListener(config.GetListenerAddress, config.GetListenerPort)
        ' Otherwise the listener waits for the Start button.
        If config.StartListenerAtStartUp Then StartListener()
        ShowStatus()
        SMGRClient.Init(config.NetDomain, config.MultiClub)
        ' The service query interval from the configuration becomes the timer's period, converted
        ' to whole milliseconds.
        tmrService.Interval = CInt(config.GetServiceQueryInterval)
        tmrService.Start()
    End Sub

    Private Sub frmTCPServer_FormClosed(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        ' Polling stops first, then the listener is stopped only if it runs, and the service
        ' manager client is stopped last.
        tmrService.Stop()
        If prvListener.IsStarted Then prvListener.StopListener()
        SMGRClient.Stop()
    End Sub

    Private Sub tmrService_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrService.Tick
        ' Close leads to FormClosed, which stops the listener and the service manager client.
        If SMGRClient.Check() = SMGRCommand.STOP Then Close()
    End Sub

    Private Sub StartListener()
        Try
            ' A failure to start is logged and shown instead of ending the program; the Start
            ' button goes through the same path.
            prvListener.StartListener()
        Catch ex As Exception
            AddEvent(ex.Message)
        End Try
    End Sub

    Private Sub btnStart_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnStart.Click
        StartListener()
    End Sub

    Private Sub btnStop_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnStop.Click
        Try
            ' StopListener is called even if the listener is not running; any exception goes to
            ' the log and the box.
            prvListener.StopListener()
        Catch ex As Exception
            AddEvent(ex.Message)
        End Try
    End Sub

    Private Sub btnTestWindow_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnTestWindow.Click
        Dim frm As New frmMain

        frm.Show()
    End Sub

    ''' <summary>
    ''' The window's own events go to the log handler as the program's own entries, and to the text
    ''' box. The listener raises them on other threads.
    ''' </summary>
    Private Sub AddEvent(ByVal whatText As String)
        ' Entries are stamped with the current time and the type INFO.
        LogsHandlerEngine.GetInstance.AddLogMessage(New ClientLogMessageInfo(Now, "INFO", whatText))
        ShowEvent(whatText)
    End Sub

    Private Sub ShowEvent(ByVal whatText As String)
        ' Events can come after the window is disposed or before its handle exists, when
        ' BeginInvoke would throw, so they are dropped then.
        If IsDisposed OrElse Not IsHandleCreated Then Exit Sub
        If InvokeRequired Then
            ' BeginInvoke queues the call on the UI thread without blocking the listener's thread.
            BeginInvoke(New Action(Of String)(AddressOf ShowEvent), whatText)
            Exit Sub
        End If
        txtEvents.AppendText(Now.ToString("dd/MM/yyyy HH:mm:ss") & "  " & whatText & vbCrLf)
        ' Every shown event also refreshes the status line, so the client count follows connects
        ' and closes.
        ShowStatus()
    End Sub

    Private Sub ShowStatus()
        ' For example: "Listener <address>:<port> started, clients: 2".
        lblStatus.Text = "Listener " & prvListener.TCPAddress & ":" & prvListener.TCPPort & " " &
            If(prvListener.IsStarted, "started", "stopped") & ", clients: " & prvListener.GetTotalClients
    End Sub

    Private Function DescribeCall(ByVal whatFunction As FunctionCall) As String
        ' For example: "12 GETCONTACT from <client address>".
        Return whatFunction.GetFunctionId & " " & whatFunction.GetFunctionName & " from " & whatFunction.GetClientIP
    End Function

    Private Sub prvLogsHandler_LogMessageArrived(ByVal whatMsg As ClientLogMessageInfo) Handles prvLogsHandler.LogMessageArrived
        ' Messages from the log handler are only shown, not logged again.
        ShowEvent(whatMsg.GetOutputForTrace)
    End Sub

    Private Sub prvListener_ListenerStarted(ByVal sender As TCPIPListener) Handles prvListener.ListenerStarted
        AddEvent("Listener started on " & sender.TCPAddress & ":" & sender.TCPPort)
    End Sub

    Private Sub prvListener_ListenerClosed(ByVal sender As TCPIPListener) Handles prvListener.ListenerClosed
        AddEvent("Listener closed")
    End Sub

    Private Sub prvListener_TCPClientConnected(ByVal sender As TCPIPListener, ByVal client As TCPIPClient) Handles prvListener.TCPClientConnected
        AddEvent("Client connected: " & client.GetRemoteIPAddress)
    End Sub

    Private Sub prvListener_TCPClientClosed(ByVal sender As TCPIPListener, ByVal client As TCPIPClient) Handles prvListener.TCPClientClosed
        AddEvent("Client closed: " & client.GetRemoteIPAddress)
    End Sub

    Private Sub prvListener_FunctionCallReceivedOk(ByVal sender As TCPIPListener, ByVal client As TCPIPClient, ByVal whatFunction As FunctionCall) Handles prvListener.FunctionCallReceivedOk
        AddEvent("Call received: " & DescribeCall(whatFunction))
    End Sub

    ''' <summary>
    ''' A packet that could not be read comes without a function.
    ''' </summary>
    Private Sub prvListener_FunctionCallReceivedError(ByVal sender As TCPIPListener, ByVal client As TCPIPClient, ByVal whatFunction As FunctionCall) Handles prvListener.FunctionCallReceivedError
        ' A packet that could not be read has no call, so only the client's address can be
        ' reported.
        If whatFunction Is Nothing Then
            AddEvent("Invalid packet from " & client.GetRemoteIPAddress)
        Else
            AddEvent("Call in error: " & DescribeCall(whatFunction))
        End If
    End Sub

    Private Sub prvListener_FunctionCallProcessed(ByVal sender As TCPIPListener, ByVal client As TCPIPClient, ByVal whatFunction As FunctionCall) Handles prvListener.FunctionCallProcessed
        AddEvent("Call processed: " & DescribeCall(whatFunction))
    End Sub

    Private Sub prvListener_FunctionCallResponseSent(ByVal sender As TCPIPListener, ByVal client As TCPIPClient, ByVal whatFunction As FunctionCall) Handles prvListener.FunctionCallResponseSent
        AddEvent("Reply sent: " & DescribeCall(whatFunction))
    End Sub
End Class
