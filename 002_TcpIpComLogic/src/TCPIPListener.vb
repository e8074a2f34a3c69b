' Accepts TCP connections on a configured address and port, wraps each accepted TcpClient in a
' TCPIPClient running on its own thread, and re-raises that client's function-call events as its
' own, adding the listener as sender. StartListener opens the socket and starts one asynchronous
' accept. Each completion in DoAcceptTcpClientCallback registers the client and then starts the
' next accept, so a single accept is pending at a time. The client list is shared by the accept
' callback thread, client close events and StopListener, so every access locks it. StopListener
' clears the started flag first, so late accept callbacks exit early, then closes and detaches all
' clients before stopping the socket.
Imports System.Net
Imports System.Net.Sockets
Public Class TCPIPListener

    '--------------------------------------------------------------------------------------------------
    Private WithEvents prvListener As TcpListener
    Private prvPort As Integer
    Private prvAddress As String
    ''' <summary>
    ''' Set only after the socket has started and the first accept has begun. The accept callback
    ''' reads it to drop connections that complete after a stop.
    ''' </summary>
    Private prvIsStarted As Boolean
    ''' <summary>
    ''' Live clients, guarded by SyncLock on the list itself. The list is created once in the
    ''' constructor and never replaced, so it stays a stable lock object.
    ''' </summary>
    Private prvClients As List(Of TCPIPClient)

    '--------------------------------------------------------------------------------------------------
    Public Event TCPClientClosed(ByVal sender As TCPIPListener, ByVal client As TCPIPClient)
    Public Event TCPClientConnected(ByVal sender As TCPIPListener, ByVal client As TCPIPClient)

    '--------------------------------------------------------------------------------------------------
    Public Event ListenerStarted(ByVal sender As TCPIPListener)
    Public Event ListenerClosed(ByVal sender As TCPIPListener)

    '--------------------------------------------------------------------------------------------------
    Public Event FunctionCallReceivedOk(ByVal sender As TCPIPListener, ByVal client As TCPIPClient, ByVal whatFunction As FunctionCall)
    Public Event FunctionCallReceivedError(ByVal sender As TCPIPListener, ByVal client As TCPIPClient, ByVal whatFunction As FunctionCall)
    Public Event FunctionCallProcessed(ByVal sender As TCPIPListener, ByVal client As TCPIPClient, ByVal whatFunction As FunctionCall)
    Public Event FunctionCallResponseSent(ByVal sender As TCPIPListener, ByVal client As TCPIPClient, ByVal whatFunction As FunctionCall)


#Region "Events"
    '--------------------------------------------------------------------------------------------------
    Private Sub FunctionResponseSentHandler(ByVal sender As TCPIPClient, ByVal whatFunc As FunctionCall)
        ' These relay handlers are attached to each client in DoAcceptTcpClientCallback. Each
        ' forwards the client's event with the listener prepended as sender.
        RaiseEvent FunctionCallResponseSent(Me, sender, whatFunc)
    End Sub

    '--------------------------------------------------------------------------------------------------
    Private Sub FunctionIsProcessedHandler(ByVal sender As TCPIPClient, ByVal whatFunc As FunctionCall)
        RaiseEvent FunctionCallProcessed(Me, sender, whatFunc)
    End Sub

    '--------------------------------------------------------------------------------------------------
    Private Sub InvalidFunctionCallHandler(ByVal sender As TCPIPClient, ByVal whatFunc As FunctionCall)
        RaiseEvent FunctionCallReceivedError(Me, sender, whatFunc)
    End Sub

    '--------------------------------------------------------------------------------------------------
    Private Sub FunctionReceiveIsCompleteHandler(ByVal sender As TCPIPClient, ByVal whatFunc As FunctionCall)
        RaiseEvent FunctionCallReceivedOk(Me, sender, whatFunc)
    End Sub

    '--------------------------------------------------------------------------------------------------
    Private Sub ClientClosedHandler(ByVal sender As TCPIPClient)
        ' Removal happens before the event is raised, so TCPClientClosed handlers already see
        ' GetTotalClients without this client.
        RemoveTCPIPClient(sender)
        RaiseEvent TCPClientClosed(Me, sender)
    End Sub
#End Region

#Region "StartStop"
    '--------------------------------------------------------------------------------------------------
    Public ReadOnly Property IsStarted() As Boolean
        Get
            Return Me.prvIsStarted
        End Get
    End Property

    Public ReadOnly Property GetTotalClients() As Integer
        Get
            ' Locked because the accept callback thread adds to the list while other threads read
            ' the count.
            SyncLock prvClients
                Return prvClients.Count
            End SyncLock
        End Get
    End Property

    '--------------------------------------------------------------------------------------------------
    Public Property TCPAddress() As String
        Get
            Return prvAddress
        End Get
        Set(ByVal value As String)
            prvAddress = value
        End Set
    End Property

    Public Property TCPPort() As Integer
        Get
            Return prvPort
        End Get
        Set(ByVal value As Integer)
            prvPort = value
        End Set
    End Property
    '--------------------------------------------------------------------------------------------------
    Public Sub StartListener()

        '--------------------------------------------------------------------------------------------------
        If prvIsStarted = True Then
            ' Throws instead of opening a second socket over the running one.
            Throw New Exception("Failed to start listener!" & vbNewLine & "Reason: Already started.")
        End If

        '--------------------------------------------------------------------------------------------------
        Dim exc As Exception = Nothing

        '--------------------------------------------------------------------------------------------------
        If prvAddress Is Nothing Then prvAddress = ""
        ' Nothing is treated like an empty address, and the trimmed value is written back to the
        ' field.
        prvAddress = prvAddress.Trim()

        Try

            If prvAddress.Length > 0 Then
                Dim addr As IPAddress = IPAddress.Parse(prvAddress)
                prvListener = New TcpListener(addr, prvPort)
            Else
                prvListener = New TcpListener(prvPort)
            End If

            '--------------------------------------------------------------------------------------------------
            prvListener.Start()
            ' The listener instance is passed as state so the callback can tell whether it belongs
            ' to the current socket or to one replaced by a stop and restart.
            prvListener.BeginAcceptTcpClient(New AsyncCallback(AddressOf DoAcceptTcpClientCallback), prvListener)

        Catch ex As Exception
            ' Any failure in parsing, binding or starting the accept is kept and rethrown as a new
            ' Exception carrying only its message. prvIsStarted then stays False, and
            ' ListenerStarted is not raised.
            exc = ex
        End Try

        If exc IsNot Nothing Then
            Throw New Exception("Failed to start listener!" & vbNewLine & "Reason: " & exc.Message)
        Else
            prvIsStarted = True
        End If

        '--------------------------------------------------------------------------------------------------
        RaiseEvent ListenerStarted(Me)

    End Sub

    '--------------------------------------------------------------------------------------------------
    Public Sub DoAcceptTcpClientCallback(ByVal ar As IAsyncResult)

        '--------------------------------------------------------------------------------------------------
        If prvIsStarted = False Then Exit Sub

        '--------------------------------------------------------------------------------------------------
        Dim listener As TcpListener = DirectCast(ar.AsyncState, TcpListener)

        '--------------------------------------------------------------------------------------------------
        Dim client As TcpClient
        Try
            ' Throws once the listener has been stopped, because the pending accept is cancelled
            ' with the socket.
            client = listener.EndAcceptTcpClient(ar)
        Catch ex As Exception
            ' A listener stopped (and maybe started again) since this accept began ends here; on a
            ' failed accept the running listener waits for the next client.
            If listener Is prvListener Then
                Try
                    listener.BeginAcceptTcpClient(New AsyncCallback(AddressOf DoAcceptTcpClientCallback), prvListener)
                Catch exStop As Exception
                End Try
            End If
            Exit Sub
        End Try

        ' A connection already dropped by the time it is accepted is not wrapped or registered.
        If client Is Nothing OrElse client.Connected = False Then Exit Sub

        '--------------------------------------------------------------------------------------------------
        Dim ti As New TCPIPClient(client)

        '--------------------------------------------------------------------------------------------------
        AddHandler ti.ClientClosed, AddressOf ClientClosedHandler
        ' All handlers are attached before the processing thread starts, so no event raised by
        ' Process can be missed.
        AddHandler ti.FunctionReceiveIsComplete, AddressOf FunctionReceiveIsCompleteHandler
        AddHandler ti.InvalidFunctionCall, AddressOf InvalidFunctionCallHandler
        AddHandler ti.FunctionIsProcessed, AddressOf FunctionIsProcessedHandler
        AddHandler ti.FunctionResponseSent, AddressOf FunctionResponseSentHandler

        SyncLock prvClients
            ' The client is added before its thread starts, so a ClientClosed raised right away
            ' finds it in the list to remove.
            prvClients.Add(ti)
        End SyncLock

        '--------------------------------------------------------------------------------------------------
        Dim tiThread As New Threading.Thread(AddressOf ti.Process)
        ' Each client gets a dedicated thread running Process. The thread object is not kept.
        tiThread.Start()

        '--------------------------------------------------------------------------------------------------
        RaiseEvent TCPClientConnected(Me, ti)

        '--------------------------------------------------------------------------------------------------
        Try
            ' Starts the next accept only after this client is registered, so connections are
            ' taken in one after another.
            listener.BeginAcceptTcpClient(New AsyncCallback(AddressOf DoAcceptTcpClientCallback), prvListener)
        Catch ex As Exception
            ' StopListener ran while this client was being taken in
        End Try
    End Sub

    '--------------------------------------------------------------------------------------------------
    Public Sub StopListener()

        '--------------------------------------------------------------------------------------------------
        If prvIsStarted = False Then
            Throw New Exception("Failed to stop listener!" & vbNewLine & "Reason: Listener not started.")
        End If
        ' Cleared before anything is torn down, so an accept callback running during the stop
        ' exits at its first check.
        prvIsStarted = False

        ' Clients are closed while their handlers are detached, so TCPClientClosed is not raised
        ' for clients closed by a stop.
        RemoveAllTCPIPClients()
        Try
            ' Errors from Stop are ignored, and ListenerClosed is raised either way.
            prvListener.Stop()
        Catch ex As Exception
        End Try

        '--------------------------------------------------------------------------------------------------
        RaiseEvent ListenerClosed(Me)

    End Sub
#End Region 'START/STOP

    ''' <summary>
    ''' Only stores the settings. No socket is opened until StartListener, which also validates the
    ''' address.
    ''' </summary>
    Sub New(ByVal whatAddress As String, ByVal whatPort As Integer)
        prvPort = whatPort
        prvAddress = whatAddress
        prvClients = New List(Of TCPIPClient)
    End Sub

    '--------------------------------------------------------------------------------------------------
    Private Sub RemoveTCPIPClient(ByVal whatClient As TCPIPClient)

        '--------------------------------------------------------------------------------------------------
        RemoveHandler whatClient.ClientClosed, AddressOf ClientClosedHandler
        RemoveHandler whatClient.FunctionReceiveIsComplete, AddressOf FunctionReceiveIsCompleteHandler
        RemoveHandler whatClient.InvalidFunctionCall, AddressOf InvalidFunctionCallHandler
        RemoveHandler whatClient.FunctionIsProcessed, AddressOf FunctionIsProcessedHandler
        RemoveHandler whatClient.FunctionResponseSent, AddressOf FunctionResponseSentHandler

        '--------------------------------------------------------------------------------------------------
        SyncLock prvClients
            ' The Contains check makes a second removal harmless, for example when a client closes
            ' after RemoveAllTCPIPClients has already cleared the list.
            If prvClients.Contains(whatClient) Then prvClients.Remove(whatClient)
        End SyncLock

    End Sub

    ''' <summary>
    ''' Holds the lock for the whole pass. Handlers are detached before CloseClient, so
    ''' ClientClosedHandler cannot call RemoveTCPIPClient and change the list in the middle of the
    ''' For Each.
    ''' </summary>
    Private Sub RemoveAllTCPIPClients()
        '--------------------------------------------------------------------------------------------------
        '--------------------------------------------------------------------------------------------------
        SyncLock prvClients

            For Each c As TCPIPClient In prvClients
                RemoveHandler c.ClientClosed, AddressOf ClientClosedHandler
                RemoveHandler c.FunctionReceiveIsComplete, AddressOf FunctionReceiveIsCompleteHandler
                RemoveHandler c.InvalidFunctionCall, AddressOf InvalidFunctionCallHandler
                RemoveHandler c.FunctionIsProcessed, AddressOf FunctionIsProcessedHandler
                RemoveHandler c.FunctionResponseSent, AddressOf FunctionResponseSentHandler
                ' Only clients not already closed are closed. Every entry still loses its handlers
                ' and is cleared below.
                If c IsNot Nothing AndAlso c.GetIsClosed = False Then

                    c.CloseClient()
                End If
            Next

            ' Emptied in one step after the loop instead of item by item, which would break the
            ' running enumeration.
            prvClients.Clear()
        End SyncLock

    End Sub
End Class
