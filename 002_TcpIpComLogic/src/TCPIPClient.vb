Imports System.Net.Sockets

Public Class TCPIPClient
    ' #############################################################
    ' #### Private Properties
    ' #############################################################
    Private prvClient As TcpClient ' The client connection
    Private prvInBuffer As System.Text.StringBuilder  ' To store the incomming message until function call has been completed
    Private prvBuffer As Byte()  ' Incomming data buffer
    Private prvBufferSize As Integer ' Size of data bufer
    Private prvFunctions As SortedList(Of Integer, FunctionCall) ' To store all the functions calls
    Private prvIsClosed As Boolean ' To see if the client has been closed
    Private prvRemoteIPAddr As String
    ' #############################################################
    ' #### End Private Properties
    ' #############################################################

    ' #############################################################
    ' #### Events
    ' #############################################################
    Public Event ClientClosed(sender As TCPIPClient) ' fires when the client has been closed
    Public Event FunctionReceiveIsComplete(sender As TCPIPClient, whatFunc As FunctionCall)  ' fires once all parts of the function have been received
    Public Event InvalidFunctionCall(sender As TCPIPClient, whatFunc As FunctionCall) ' fired when the function is in correct
    Public Event FunctionIsProcessed(sender As TCPIPClient, whatFunc As FunctionCall)  ' fires once the function has been completed / processed
    Public Event FunctionResponseSent(sender As TCPIPClient, whatFunc As FunctionCall)  ' fires once the response has been sent to the user
    ' #############################################################
    ' #### End Events
    ' #############################################################

    ' #############################################################
    ' #### Public Properties
    ' #############################################################
    Public ReadOnly Property GetRemoteIPAddress As String
        Get
            Return prvRemoteIPAddr
        End Get
    End Property
    ''' <summary>
    ''' Becomes True on the first CloseClient call and never changes back.
    ''' </summary>
    Public ReadOnly Property GetIsClosed As Boolean
        Get
            Return prvIsClosed
        End Get
    End Property
    ' #############################################################
    ' #### End Public Properties
    ' #############################################################

    ' #############################################################
    ' #### Public Functions and Subs
    ' #############################################################
    Public Sub New(ByVal whatClient As TcpClient)
        ' Initializes the class
        ' 
        ' Parms:           
        '       whatClient : the class it must handle

        ' copy the client
        prvClient = whatClient

        ' Initialize everything
        If prvClient Is Nothing OrElse prvClient.Connected = False Then
            prvRemoteIPAddr = ""
        Else
            Try
                ' Any failure reading the remote endpoint leaves the address as an empty string,
                ' and that string is passed to every FunctionCall.
                Dim remoteEndPoint As Net.IPEndPoint = CType(prvClient.Client.RemoteEndPoint, Net.IPEndPoint)
                If remoteEndPoint Is Nothing Then
                    prvRemoteIPAddr = ""
                Else
                    prvRemoteIPAddr = remoteEndPoint.Address.ToString
                End If
            Catch ex As Exception
                prvRemoteIPAddr = ""
            End Try
        End If

        prvInBuffer = New System.Text.StringBuilder
        ' A single read returns at most 10240 bytes.
        prvBufferSize = 10240
        prvFunctions = New SortedList(Of Integer, FunctionCall)
    End Sub

    ''' <summary>
    ''' Call this once after construction. Every later read is started again from the end of
    ''' ReadStreamData.
    ''' </summary>
    Public Sub Process()
        ' This is the main processing section of the function
        ReDim prvBuffer(prvBufferSize - 1)

        ' Once we have started reading we will
        ' start the data process phase of the function
        prvClient.GetStream.BeginRead(prvBuffer, 0, prvBufferSize, AddressOf ReadStreamData, Nothing)
    End Sub

    ''' <summary>
    ''' The socket is closed on every call, but ClearAllFunctions and the ClientClosed event only
    ''' run on the first call.
    ''' </summary>
    Public Sub CloseClient()
        ' Shut down the client
        ' 
        ' Parms: - none   
        If Not prvClient Is Nothing Then prvClient.Close()

        ' if already closed the leave
        If prvIsClosed = True Then Exit Sub
        ' else close
        prvIsClosed = True

        ' clear all functions
        ClearAllFunctions()

        ' fire the event
        RaiseEvent ClientClosed(Me)
    End Sub
    ' #############################################################
    ' #### End Public Functions and Subs
    ' #############################################################

    ' #############################################################
    ' #### Private Functions and Subs
    ' #############################################################

    Private Sub ReadStreamData(ByVal result As System.IAsyncResult)
        ' This does the buffering process.
        ' Each function should be to fiunish within 1 second

        ' Parms:     The Data Buffer

        SyncLock prvClient
            ' A callback that arrives after CloseClient stops here, so reading is never restarted
            ' on a closed client.
            If prvIsClosed Then Exit Sub

            ' If the client is closed then close the system
            If Not prvClient.Connected Then
                CloseClient()
                Exit Sub
            End If
        End SyncLock

        ' dont let other process close this
        Dim numBytesRead As Integer
        Dim Err As Exception = Nothing
        ' TcpClient.GetStream returns the same NetworkStream each time, so this lock is the one
        ' the reply writers also hold, and EndRead never overlaps a write.
        SyncLock prvClient.GetStream
            ' if coming here then no need to just lock the prvClient
            ' lock the stream instead
            If Not prvClient.Connected Then
                CloseClient()
                Exit Sub
            End If

            Try
                ' Read the stream
                numBytesRead = prvClient.GetStream.EndRead(result)
            Catch ex As Exception
                Err = ex
            End Try

            ' A read of zero bytes means the remote side has closed. That, or any EndRead
            ' exception, closes the client and starts no further read.
            If Err Is Nothing AndAlso numBytesRead <> 0 Then
                ' Good - connection completed ok
                ' Do nothing
            Else
                ' connection can not happen again
                CloseClient()
                Exit Sub
            End If
        End SyncLock

        ' Get the string - we cant lock the buffer since we need this here

        Dim msg As String
        SyncLock prvBuffer
            ' Each completed read is taken as one whole message: the bytes received are decoded as
            ' UTF-8 and trimmed, and no other framing is applied.
            msg = System.Text.Encoding.UTF8.GetString(prvBuffer, 0, numBytesRead).Trim
            ' A fresh zeroed array is allocated here, and the BeginRead below fills it for the
            ' next message.
            ReDim prvBuffer(prvBufferSize - 1) ' we have gotten what we need. Lets redim this so that it is ready for the next call
        End SyncLock

        Dim options As String = "" ' this will contain the response to the customer
        Dim sData As Byte() = Nothing
        ' We have a complete message here
        If msg.ToUpper.CompareTo(FunctionIdRequest) = 0 Then
            ' Ids come from the shared FunctionIdsFactory instance, not from a per-client counter.
            Dim nextFunctionId As Integer = FunctionIdsFactory.GetInstance.GetNextFunctionId
            Dim newFunctionCall As FunctionCall = New FunctionCall(nextFunctionId, Me.prvRemoteIPAddr)

            ' Now add all the functions
            AddHandler newFunctionCall.FunctionReceiveIsComplete, AddressOf FunctionCallOkHandler
            AddHandler newFunctionCall.InvalidFunctionCall, AddressOf FunctionCallErrHandler
            AddHandler newFunctionCall.FunctionIsProcessed, AddressOf FunctionIsProcessedHandler
            AddHandler newFunctionCall.FunctionResponseSent, AddressOf FunctionIsSentHandler

            SyncLock prvFunctions
                ' SortedList.Add throws ArgumentException if this id is already a key in the list.
                prvFunctions.Add(newFunctionCall.GetFunctionId, newFunctionCall)
            End SyncLock

            ' For id 42 the reply is "<FUNCTION_ID>42</FUNCTION_ID>".
            options = FunctionIdReturnStart & nextFunctionId.ToString.Trim & FunctionIdReturnEnd
            sData = System.Text.Encoding.UTF8.GetBytes(options)

            ' Send the message
            Try
                ' Write errors are swallowed, so a lost reply does not stop the read loop.
                SyncLock prvClient.GetStream
                    prvClient.GetStream.Write(sData, 0, sData.Length)
                End SyncLock
            Catch ex As Exception

            End Try
        Else
            ' This should be adding info to the current function call
            ' I will then add the sent data to the prvBuffer
            Dim receivedMsg As MessagePacket = New MessagePacket(msg)

            ' The packet is rejected if it is an ErrorMsg, or if its function id or sequence id is
            ' below 1. Duplicate sequences are left to AddMessagePart.
            If (receivedMsg.GetMessagePacketType = mdEnums.MessageType.ErrorMsg) OrElse (receivedMsg.GetFunctionId() < 1) OrElse (receivedMsg.GetSequenceId < 1) Then
                'MessagePacket The Message needs to be an MessagePacket type message.
                ' - This can only have function id's > 0
                ' - The first sequnece position has to be 1
                ' - The sequence has to be unique within a function call. this will be tested via
                '   AddMessagePart function
                ' So if this class does not pass all the above then we fire the invalid function even ...
                options = Error_Response_Start & InvalidPacketResponse & Error_Response_End
                sData = System.Text.Encoding.UTF8.GetBytes(options)

                ' Nothing is passed as the function here, unlike the handler path, so listeners
                ' must accept a null whatFunc.
                RaiseEvent InvalidFunctionCall(Me, Nothing)
            Else
                ' It is an MessagePacket and hopefully the sequence is in the right order
                SyncLock prvFunctions
                    If prvFunctions.ContainsKey(receivedMsg.GetFunctionId) Then
                        ' See if we can add this message packet to the function
                        Try
                            ' Any exception from AddMessagePart is returned to the client as the
                            ' text inside the ERROR tag.
                            prvFunctions.Item(receivedMsg.GetFunctionId).AddMessagePart(receivedMsg)
                        Catch ex As Exception
                            Err = ex
                        End Try

                        If Not Err Is Nothing Then
                            ' we had an issue here
                            options = Error_Response_Start & Err.Message & Error_Response_End
                            sData = System.Text.Encoding.UTF8.GetBytes(options)
                        End If
                    Else
                        ' Invalid function id
                        options = Error_Response_Start & InvalidFunctionIdResponse & Error_Response_End
                        sData = System.Text.Encoding.UTF8.GetBytes(options)
                    End If
                End SyncLock
            End If

            ' send any errors to the client if exists
            If options.Length > 0 Then

                ' Send the message
                Try
                    SyncLock prvClient.GetStream
                        prvClient.GetStream.Write(sData, 0, sData.Length)
                    End SyncLock
                Catch ex As Exception

                End Try

            End If
        End If

        ' start waiting for input again for the old client
        ' For now we will just read data the same way.
        ' Again we want this process to be between 1 and 2 reads per
        ' complete data function

        '  start reading
        Err = Nothing
        Try
            prvClient.GetStream.BeginRead(prvBuffer, 0, prvBufferSize, AddressOf ReadStreamData, Nothing)
        Catch ex As Exception
            Err = ex
        End Try

        If Not Err Is Nothing Then
            ' we had an error on trying to start the reading process
            CloseClient()
            Exit Sub
        End If

        ' Finished everything.
    End Sub

    ''' <summary>
    ''' Runs when a FunctionCall reports that all its parts have arrived. CALL_OK is written before
    ''' the function is handed to FunctionsProcessor.
    ''' </summary>
    Private Sub FunctionCallOkHandler(ByVal sender As FunctionCall)
        ' The call we notify of the sender that everything is ok
        If prvIsClosed Then Exit Sub
        If prvClient.Connected = False Then
            CloseClient()
            Exit Sub
        End If

        ' The function has been completed.
        ' We will send the ok response
        Dim options As String = FunctionCallOkStart & sender.GetFunctionId.ToString & FunctionCallOkEnd
        Dim sData As Byte() = System.Text.Encoding.UTF8.GetBytes(options)

        ' Send the message
        SyncLock prvClient.GetStream
            Try
                prvClient.GetStream.Write(sData, 0, sData.Length)
            Catch ex As Exception
                'problem
            End Try
        End SyncLock

        ' call all functions have been recieved.
        RaiseEvent FunctionReceiveIsComplete(Me, sender)

        FunctionsProcessor.GetInstance.ProcessFunction(sender)
    End Sub

    ''' <summary>
    ''' The handlers are removed and the function is dropped from prvFunctions before
    ''' InvalidFunctionCall is raised, so listeners see it already gone.
    ''' </summary>
    Private Sub FunctionCallErrHandler(ByVal sender As FunctionCall)
        ' The call we notify of the sender that everything is not ok
        If prvIsClosed Then Exit Sub
        If prvClient.Connected = False Then
            CloseClient()
            Exit Sub
        End If

        ' The function has failed.
        ' We will send the error response
        Dim options As String = FunctionCallErrStart & sender.GetFunctionId.ToString & FunctionCallErrEnd
        Dim sData As Byte() = System.Text.Encoding.UTF8.GetBytes(options)

        ' Send the message
        SyncLock prvClient.GetStream
            Try
                prvClient.GetStream.Write(sData, 0, sData.Length)
            Catch ex As Exception
                'problem
            End Try
        End SyncLock

        ' remove the detailed functions
        RemoveHandler sender.FunctionReceiveIsComplete, AddressOf FunctionCallOkHandler
        RemoveHandler sender.InvalidFunctionCall, AddressOf FunctionCallErrHandler
        RemoveHandler sender.FunctionIsProcessed, AddressOf FunctionIsProcessedHandler
        RemoveHandler sender.FunctionResponseSent, AddressOf FunctionIsSentHandler

        ' Now remove the function from the list
        SyncLock prvFunctions
            If prvFunctions.ContainsKey(sender.GetFunctionId) Then prvFunctions.Remove(sender.GetFunctionId)
        End SyncLock

        ' fire the event
        RaiseEvent InvalidFunctionCall(Me, sender)
    End Sub

    ''' <summary>
    ''' Splits the response into fragments and writes them in order. The first fragment carries the
    ''' START_RESPONSE_INIT header with the id, each later one START_RESPONSE_FRAG with the id and its
    ''' SEQ_ID (counted from 2). Every fragment but the last ends with END_RESPONSE_FRAG, the last
    ''' with END_RESPONSE.
    ''' </summary>
    Private Sub FunctionIsProcessedHandler(ByVal sender As FunctionCall)
        ' This is the point we send the response, once we have the info 


        Dim msgToSend As String = StartResponseMsgHeader & Function_Id & sender.GetFunctionId.ToString & End_Function_Id
        Dim msgToExtendFrag As String = StartResponseFragmentMsgHeader & Function_Id & sender.GetFunctionId.ToString & End_Function_Id & Sequence_Id
        Dim fragMsg() As String = Me.GetFragmentedResponse(sender.GetResponse)
        Dim totalFunc As Integer = fragMsg.Length
        Dim sendSuccess As Boolean = True

        ' append the numbers
        If totalFunc > 0 Then
            fragMsg(0) = msgToSend & fragMsg(0)
            If totalFunc > 1 Then
                fragMsg(0) = fragMsg(0) & EndResponseFragmentMsgHeader
                For i As Integer = 1 To totalFunc - 1
                    fragMsg(i) = msgToExtendFrag & (i + 1).ToString & End_Sequence_Id & fragMsg(i) & If(i < totalFunc - 1, EndResponseFragmentMsgHeader, EndResponseMsgHeader)
                Next
            Else
                ' A response that fits in one fragment is closed with END_RESPONSE.
                fragMsg(0) = fragMsg(0) & EndResponseMsgHeader ' only one
            End If

            'send the messages
            For i As Integer = 0 To totalFunc - 1
                ' If the connection drops partway through, the remaining fragments are skipped and
                ' False is passed to ResponseWasSent.
                If prvClient Is Nothing OrElse prvClient.Connected = False Then
                    ' close the program
                    sendSuccess = False
                    Exit For
                End If

                ' Send the message
                Dim sData As Byte() = System.Text.Encoding.UTF8.GetBytes(fragMsg(i))
                Try
                    SyncLock prvClient.GetStream
                        prvClient.GetStream.Write(sData, 0, sData.Length)
                    End SyncLock
                Catch ex As Exception
                    ' the client has gone while its reply was being written
                    sendSuccess = False
                    Exit For
                End Try
                ' Each fragment costs at least 10 ms, so a three-fragment response adds about 30 ms.
                System.Threading.Thread.Sleep(10)
            Next
        End If

        ' Now remove the functions
        RaiseEvent FunctionIsProcessed(Me, sender)

        ' Now mark the sender that this has been sent
        sender.ResponseWasSent(sendSuccess)

    End Sub

    ''' <summary>
    ''' Unhooks all four handlers before the function leaves the list, so this client gets no more
    ''' events from it.
    ''' </summary>
    Private Sub FunctionIsSentHandler(ByVal sender As FunctionCall)
        ' The function response has just been sent to the client
        ' We will just remove the function now

        ' remove the detailed functions
        RemoveHandler sender.FunctionReceiveIsComplete, AddressOf FunctionCallOkHandler
        RemoveHandler sender.InvalidFunctionCall, AddressOf FunctionCallErrHandler
        RemoveHandler sender.FunctionIsProcessed, AddressOf FunctionIsProcessedHandler
        RemoveHandler sender.FunctionResponseSent, AddressOf FunctionIsSentHandler

        ' Now remove the function from the list 
        SyncLock prvFunctions
            If prvFunctions.ContainsKey(sender.GetFunctionId) Then prvFunctions.Remove(sender.GetFunctionId)
        End SyncLock

        ' fire the message
        RaiseEvent FunctionResponseSent(Me, sender)

    End Sub

    Private Sub ClearAllFunctions()
        ' remove all functions that are still open
        SyncLock prvFunctions
            Dim totfunc As Integer = prvFunctions.Values.Count

            ' The loop counts downward because each Remove shifts the later indexes of Values.
            For i As Integer = totfunc - 1 To 0 Step -1
                ' Get the function out
                Dim myfunc As FunctionCall = prvFunctions.Values(i)

                ' remove the detailed functions
                RemoveHandler myfunc.FunctionReceiveIsComplete, AddressOf FunctionCallOkHandler
                RemoveHandler myfunc.InvalidFunctionCall, AddressOf FunctionCallErrHandler
                RemoveHandler myfunc.FunctionIsProcessed, AddressOf FunctionIsProcessedHandler
                RemoveHandler myfunc.FunctionResponseSent, AddressOf FunctionIsSentHandler

                prvFunctions.Remove(myfunc.GetFunctionId)

            Next
        End SyncLock

    End Sub

    ''' <summary>
    ''' Cuts the trimmed response into pieces of at most packSize characters.
    ''' </summary>
    Private Function GetFragmentedResponse(ByVal mainString As String) As String()
        Dim estLen As Integer

        ' first lets get all the estimated lengths
        Dim msgPcks As List(Of String) = New List(Of String)
        Dim StartPos As Integer = 0
        ' The limit counts characters, not bytes, so non-ASCII text encodes to more than 9600
        ' bytes per fragment. For 20000 characters the fragments are 9600, 9600 and 800.
        Dim packSize As Integer = 9600
        mainString = mainString.Trim
        Dim responseLen As Integer = mainString.Length

        ' An empty response still yields one empty fragment: Substring(0, 0) is added once, then
        ' StartPos 0 >= 0 ends the loop. The caller therefore always gets at least one element.
        While True

            If (responseLen - StartPos) > packSize Then
                estLen = packSize
            Else
                estLen = responseLen - StartPos
            End If

            msgPcks.Add(mainString.Substring(StartPos, estLen))
            StartPos += estLen

            If StartPos >= responseLen Then
                Exit While
            End If
        End While

        Return msgPcks.ToArray
    End Function
    ' #############################################################
    ' #### End Private Functions and Subs
    ' #############################################################
End Class
