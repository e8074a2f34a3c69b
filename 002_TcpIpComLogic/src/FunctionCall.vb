''' <summary>
''' One call of a client, put together from its packets. The packets' bodies are kept by sequence
''' id; when the END_FUNC packet and every sequence from 1 to it are in, the bodies are joined in
''' sequence order and read as FUNCTION_NAME followed by any number of PARAMETER tags.
''' </summary>
Public Class FunctionCall
    Private prvFunctionId As Integer
    Private prvClientIP As String
    Private prvFunctionName As String
    Private prvParams As New List(Of FunctionParameter)
    Private prvParts As New SortedList(Of Integer, String)
    Private prvLastSeqId As Integer
    Private prvIsComplete As Boolean
    Private prvIsInError As Boolean
    Private prvIsProcessed As Boolean
    Private prvResponse As String

    Public Event FunctionReceiveIsComplete(ByVal sender As FunctionCall) ' all parts are in and the call could be read
    Public Event InvalidFunctionCall(ByVal sender As FunctionCall) ' all parts are in but the call has no function name
    Public Event FunctionIsProcessed(ByVal sender As FunctionCall) ' the engine has answered
    Public Event FunctionResponseSent(ByVal sender As FunctionCall) ' the answer has been written to the client

    Public ReadOnly Property GetFunctionId As Integer
        Get
            Return prvFunctionId
        End Get
    End Property
    Public ReadOnly Property GetClientIP As String
        Get
            Return prvClientIP
        End Get
    End Property
    Public ReadOnly Property GetFunctionName As String
        Get
            Return prvFunctionName
        End Get
    End Property
    Public Function GetFunctionParams() As FunctionParameter()
        Return prvParams.ToArray
    End Function
    Public ReadOnly Property GetIsCallComplete As Boolean
        Get
            Return prvIsComplete
        End Get
    End Property
    Public ReadOnly Property GetIsCallInError As Boolean
        Get
            Return prvIsInError
        End Get
    End Property
    Public ReadOnly Property GetIsProcessed As Boolean
        Get
            Return prvIsProcessed
        End Get
    End Property
    ''' <summary>
    ''' The reply body: the engine's message, wrapped in ERROR tags when the call failed.
    ''' </summary>
    Public ReadOnly Property GetResponse As String
        Get
            Return prvResponse
        End Get
    End Property

    Public Sub New(ByVal whatId As Integer, ByVal whatClientIP As String)
        prvFunctionId = whatId
        prvClientIP = whatClientIP
        prvFunctionName = ""
        prvResponse = ""
    End Sub

    ''' <summary>
    ''' A sequence id that came already, or a part for a call that is already complete or in error,
    ''' throws; the client gets the message inside ERROR tags.
    ''' </summary>
    Public Sub AddMessagePart(ByVal whatPacket As MessagePacket)
        Dim body As New System.Text.StringBuilder
        SyncLock prvParts
            If prvIsComplete OrElse prvIsInError Then
                Throw New Exception("Function " & prvFunctionId.ToString & " has already been received.")
            End If
            If prvParts.ContainsKey(whatPacket.GetSequenceId) Then
                Throw New Exception("Sequence " & whatPacket.GetSequenceId.ToString & " of function " & prvFunctionId.ToString & " has already been received.")
            End If
            prvParts.Add(whatPacket.GetSequenceId, whatPacket.GetMessage)
            If whatPacket.IsLastMessage Then prvLastSeqId = whatPacket.GetSequenceId

            ' The keys are sorted and unique, so when key number prvLastSeqId is prvLastSeqId itself,
            ' every sequence from 1 to the last one is in.
            If prvLastSeqId = 0 OrElse prvParts.Count < prvLastSeqId OrElse prvParts.Keys(prvLastSeqId - 1) <> prvLastSeqId Then Exit Sub
            For i As Integer = 0 To prvLastSeqId - 1
                body.Append(prvParts.Values(i))
            Next
            ReadFunction(body.ToString)
            If prvFunctionName.Length > 0 Then
                prvIsComplete = True
            Else
                prvIsInError = True
            End If
        End SyncLock

        If prvIsComplete Then
            RaiseEvent FunctionReceiveIsComplete(Me)
        Else
            RaiseEvent InvalidFunctionCall(Me)
        End If
    End Sub

    ''' <summary>
    ''' Records the engine's answer and raises FunctionIsProcessed.
    ''' </summary>
    Public Sub FunctionProcessed(ByVal isOk As Boolean, ByVal whatMessage As String)
        prvIsProcessed = True
        If isOk Then
            prvResponse = whatMessage
        Else
            prvResponse = Error_Response_Start & whatMessage & Error_Response_End
        End If
        RaiseEvent FunctionIsProcessed(Me)
    End Sub

    Public Sub ResponseWasSent(ByVal success As Boolean)
        RaiseEvent FunctionResponseSent(Me)
    End Sub

    Private Sub ReadFunction(ByVal whatBody As String)
        Dim param As String
        prvFunctionName = GetValueBetweenTags(whatBody, FunctionNameStart, FunctionNameEnd, True, False, True).Trim
        If prvFunctionName.Length = 0 Then Exit Sub
        Do
            param = GetValueBetweenTags(whatBody, FunctionParamStart, FunctionParamEnd, True, False, True)
            If param.Length = 0 Then Exit Do
            prvParams.Add(New FunctionParameter(GetValueBetweenTags(param, FunctionParamNameStart, FunctionParamNameEnd, True, False, True),
                                                GetValueBetweenTags(param, FunctionParamValueStart, FunctionParamValueEnd, True, False, False)))
        Loop
    End Sub
End Class
