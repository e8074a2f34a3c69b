''' <summary>
''' Parses one trimmed text packet of a function call into a function id, a sequence number, a body
''' and a last-packet flag. A packet opens with either the start-function header, which fixes the
''' sequence number at 1, or the fragment header, which must carry its own sequence tag. The id tag
''' must come straight after the header, and in fragments the sequence tag comes straight after
''' that. The body is the text before the first end-function or end-fragment tag, and which of the
''' two is found sets IsLastMessage. Any malformed part marks the packet ErrorMsg and leaves the
''' body empty.
''' </summary>
Public Class MessagePacket
    Private prvFunctionId As Integer
    Private prvSeqId As Integer
    Private prvMsg As String
    ''' <summary>
    ''' Only ever assigned ErrorMsg here; a packet that parses keeps the field's default value,
    ''' Fragment.
    ''' </summary>
    Private prvMsgType As MessageType
    ''' <summary>
    ''' Keeps the whole trimmed input, before any header or tag is stripped.
    ''' </summary>
    Private prvMsgFull As String
    Private prvIsLast As Boolean
    Public ReadOnly Property GetMessage As String
        Get
            Return prvMsg
        End Get
    End Property
    Public ReadOnly Property GetMessagePacketType As MessageType
        Get
            Return prvMsgType
        End Get
    End Property
    Public Function GetFunctionId() As Integer
        Return prvFunctionId
    End Function
    Public ReadOnly Property GetSequenceId() As Integer
        Get
            Return prvSeqId
        End Get
    End Property
    Public ReadOnly Property IsFirstMessage() As Boolean
        Get
            Return prvSeqId = 1
        End Get
    End Property
    Public ReadOnly Property IsLastMessage() As Boolean
        Get
            Return prvIsLast
        End Get
    End Property

    ''' <summary>
    ''' Example:
    ''' "&lt;START_FRAG&gt;&lt;ID&gt;12&lt;/ID&gt;&lt;SEQ_ID&gt;2&lt;/SEQ_ID&gt;more&lt;END_FUNC&gt;"
    ''' gives id 12, sequence 2, body "more" and IsLastMessage True; with &lt;START_FUNC&gt; the
    ''' sequence tag is not parsed and the sequence is 1.
    ''' </summary>
    Public Sub New(ByVal whatMsg As String)
        If whatMsg Is Nothing Then
            whatMsg = ""
        End If
        whatMsg = whatMsg.Trim()
        prvMsgFull = whatMsg
        prvMsg = ""
        If whatMsg.StartsWith(StartFunctionMsgHeader, System.StringComparison.CurrentCultureIgnoreCase) Then
            ' it starts
            prvSeqId = 1
            whatMsg = whatMsg.Substring(StartFunctionMsgHeader.Length)
            prvFunctionId = GetFunctionIdFromMsg(whatMsg)
            ' Missing, non-numeric or non-positive ids all give a value below 1; a number too
            ' large for Integer makes CInt throw, and that exception leaves the constructor.
            If prvFunctionId < 1 Then    ' get function id
                prvMsgType = MessageType.ErrorMsg
                Return

            End If
        ElseIf whatMsg.StartsWith(StartFragmentMsgHeader, System.StringComparison.CurrentCultureIgnoreCase) Then
            whatMsg = whatMsg.Substring(StartFragmentMsgHeader.Length)
            prvFunctionId = GetFunctionIdFromMsg(whatMsg)
            If prvFunctionId < 1 Then    ' get function id
                prvMsgType = MessageType.ErrorMsg
                Return
            End If
            prvSeqId = GetSequenceIdFromMsg(whatMsg)
            If prvSeqId < 1 Then
                prvMsgType = MessageType.ErrorMsg
                Return
            End If

        Else
            prvMsgType = MessageType.ErrorMsg
            Return

        End If
        If Not RemoveEndTag(whatMsg) Then
            prvMsgType = MessageType.ErrorMsg
        Else
            prvMsg = whatMsg
        End If

    End Sub
    Private Function GetFunctionIdFromMsg(ByRef whatMsg As String) As Integer
        whatMsg = whatMsg.Trim()
        ' isFirstTag True requires the tag at the very start of the remaining text, and
        ' removeFromMain cuts the tag pair out, so the caller's string then starts with whatever
        ' followed it.
        Dim msgFunctionId As String = GetValueBetweenTags(whatMsg, Function_Id, End_Function_Id, True, False, True).Trim()
        ' IsNumeric accepts decimal text such as "2.5", which CInt then rounds to the nearest even
        ' integer, here 2.
        If msgFunctionId.Length = 0 OrElse Not IsNumeric(msgFunctionId) Then
            Return -1
        End If
        Return CInt(msgFunctionId)

    End Function
    Private Function GetSequenceIdFromMsg(ByRef whatMsg As String) As Integer
        whatMsg = whatMsg.Trim()
        Dim msgSeq As String = GetValueBetweenTags(whatMsg, Sequence_Id, End_Sequence_Id, True, False, True).Trim()
        If msgSeq.Length = 0 OrElse Not IsNumeric(msgSeq) Then
            Return -1
        End If
        Return CInt(msgSeq)

    End Function
    Private Function RemoveEndTag(ByRef whatString As String) As Boolean
        whatString = whatString.Trim()
        ' End-function is tried before end-fragment, so that tag is what marks the final packet;
        ' any text after the end tag is dropped.
        Dim posi As Integer = whatString.IndexOf(EndFunctionMsgHeader, System.StringComparison.CurrentCultureIgnoreCase)
        ' Requiring posi > 0 means an end tag at index 0, which is an empty body, counts as not
        ' found, and the packet becomes an error.
        If posi > 0 Then
            whatString = whatString.Substring(0, posi)
            prvIsLast = True
        Else
            posi = whatString.IndexOf(EndFragmentMsgHeader, System.StringComparison.CurrentCultureIgnoreCase)
            If posi > 0 Then
                whatString = whatString.Substring(0, posi)
                prvIsLast = False
            Else
                Return False
            End If
        End If
        Return True
    End Function

End Class
