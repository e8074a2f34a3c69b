Imports TcpIpComLogic
Imports Xunit

''' <summary>
''' The rules underneath the protocol: packet framing and the tag and date readers.
''' </summary>
Public Class RulesTests

    <Fact>
    Public Sub MessagePacketReadsFirstAndLaterFragments()
        ' A leading space, a lower-case start tag and a trailing space are all accepted. END_FRAG
        ' marks the packet as not last, and a first packet counts as sequence 1 without a SEQ_ID
        ' tag.
        Dim first As New MessagePacket(" <start_func><ID>7</ID><FUNCTION_NAME>F</FUNCTION_NAME><END_FRAG> ")
        Assert.Equal(MessageType.Fragment, first.GetMessagePacketType)
        Assert.Equal(7, first.GetFunctionId())
        Assert.Equal(1, first.GetSequenceId)
        Assert.False(first.IsLastMessage)
        Assert.Equal("<FUNCTION_NAME>F</FUNCTION_NAME>", first.GetMessage)

        ' A later fragment takes its sequence from SEQ_ID. END_FUNC marks it as last, and anything
        ' after that end marker is dropped from the message.
        Dim last As New MessagePacket("<START_FRAG><ID>7</ID><SEQ_ID>3</SEQ_ID>body<END_FUNC>ignored")
        Assert.Equal(3, last.GetSequenceId)
        Assert.True(last.IsLastMessage)
        Assert.Equal("body", last.GetMessage)
    End Sub

    ''' <summary>
    ''' The cases, in order: no start tag, an id that is not a number, an id that does not follow
    ''' the start tag, a later fragment without SEQ_ID, no end marker, and an empty body.
    ''' </summary>
    <Theory>
    <InlineData("<FUNCTION_NAME>F</FUNCTION_NAME><END_FUNC>")>
    <InlineData("<START_FUNC><ID>x</ID>body<END_FUNC>")>
    <InlineData("<START_FUNC>body<ID>7</ID><END_FUNC>")>
    <InlineData("<START_FRAG><ID>7</ID>body<END_FUNC>")>
    <InlineData("<START_FUNC><ID>7</ID>body")>
    <InlineData("<START_FUNC><ID>7</ID><END_FUNC>")>
    Public Sub MessagePacketRejectsBadFraming(ByVal whatMsg As String)
        Dim packet As New MessagePacket(whatMsg)
        Assert.Equal(MessageType.ErrorMsg, packet.GetMessagePacketType)
        Assert.Equal("", packet.GetMessage)
    End Sub

    <Fact>
    Public Sub GetValueBetweenTagsFindsAndCutsOut()
        Dim msg As String = "<ID>42</ID>rest"
        ' Tags match regardless of case. With the last flag set, the value and its tags are cut
        ' out of the text, which is passed by reference.
        Assert.Equal("42", GetValueBetweenTags(msg, "<id>", "</id>", True, False, True))
        Assert.Equal("rest", msg)

        msg = "lead<A>1</A>"
        ' With the first flag set, the tag must open the text, so leading text gives an empty
        ' result.
        Assert.Equal("", GetValueBetweenTags(msg, "<A>", "</A>", True, False, False))
        Assert.Equal("1", GetValueBetweenTags(msg, "<A>", "</A>", False, True, False))
        Assert.Equal("", GetValueBetweenTags(msg, "<B>", "</B>", False, False, False))
        Assert.Equal("", GetValueBetweenTags(msg, "<A>", "</B>", False, False, False))
        ' None of the four reads had the last flag set, so the text is left untouched.
        Assert.Equal("lead<A>1</A>", msg)
    End Sub

    <Fact>
    Public Sub IsValidDateTimeValueChecksDateAndReadsTime()
        Dim result As Nullable(Of DateTime)
        ' The time needs the trailing "h"; hours and minutes then go into the result.
        Assert.True(IsValidDateTimeValue("20240315 09:30h", result))
        Assert.Equal(New DateTime(2024, 3, 15, 9, 30, 0), result.Value)

        Assert.False(IsValidDateTimeValue("20240315 09:30", result))
        Assert.False(IsValidDateTimeValue("20140315 09:30h", result))
        ' An impossible day fails, and the result is left without a value.
        Assert.False(IsValidDateTimeValue("20150231 09:30h", result))
        Assert.False(result.HasValue)
    End Sub
End Class
