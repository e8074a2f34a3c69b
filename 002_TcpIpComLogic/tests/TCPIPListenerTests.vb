Imports System.Threading
Imports TcpIpComLogic
Imports Xunit

''' <summary>
''' The protocol through a real listener on 127.0.0.1, as a client of the program talks to it.
''' </summary>
<Collection("FunctionsProcessor")>
Public Class TCPIPListenerTests
    Inherits ListenerTest

    <Fact>
    Public Sub FunctionIdRequestGivesANewIdToEveryClient()
        Dim first As Integer = prvClient.NewFunctionId()
        Using other As New ProtocolClient(prvPort)
            Assert.True(other.NewFunctionId() > first)
        End Using
        Assert.True(first >= 1)
    End Sub

    <Fact>
    Public Sub AClientsCloseIsReported()
        Dim closed As New ManualResetEventSlim
        AddHandler prvListener.TCPClientClosed, Sub(sender, client) closed.Set()
        Using other As New ProtocolClient(prvPort)
            other.NewFunctionId()
            prvClient.NewFunctionId()
            Assert.Equal(2, prvListener.GetTotalClients)
        End Using
        Assert.True(closed.Wait(5000))
        Assert.Equal(1, prvListener.GetTotalClients)
    End Sub

    <Fact>
    Public Sub FragmentsAreJoinedInSequenceOrder()
        Dim id As Integer = prvClient.NewFunctionId()
        ' The last part comes first; the function name is cut across the two parts.
        prvClient.Send("<START_FRAG><ID>" & id & "</ID><SEQ_ID>2</SEQ_ID>HO</FUNCTION_NAME><END_FUNC>")
        Thread.Sleep(300)
        Assert.Equal("<CALL_OK>" & id & "</CALL_OK>", prvClient.Request("<START_FUNC><ID>" & id & "</ID><FUNCTION_NAME>EC<END_FRAG>", "</CALL_OK>"))
    End Sub

    <Fact>
    Public Sub BadPacketsAreAnsweredWithErrors()
        Assert.Equal("<ERROR>Invalid Packet</ERROR>", prvClient.Request("<FUNCTION_NAME>X</FUNCTION_NAME><END_FUNC>", "</ERROR>"))
        Assert.Equal("<ERROR>Invalid function id</ERROR>", prvClient.Request("<START_FUNC><ID>" & Integer.MaxValue & "</ID><FUNCTION_NAME>X</FUNCTION_NAME><END_FUNC>", "</ERROR>"))
    End Sub

    <Fact>
    Public Sub TheSameSequenceTwiceIsAnError()
        Dim id As Integer = prvClient.NewFunctionId()
        Dim part As String = "<START_FUNC><ID>" & id & "</ID><FUNCTION_NAME>X</FUNCTION_NAME><END_FRAG>"
        prvClient.Send(part)
        Thread.Sleep(300)
        Assert.Matches("^<ERROR>Sequence 1 .+</ERROR>$", prvClient.Request(part, "</ERROR>"))
        ' The connection stays open: the call's last part completes it and its reply comes.
        FunctionsProcessor.GetInstance.ProcessorEngine = New NameEngine
        Assert.Equal("<CALL_OK>" & id & "</CALL_OK>", prvClient.Request("<START_FRAG><ID>" & id & "</ID><SEQ_ID>2</SEQ_ID><PARAMETER></PARAMETER><END_FUNC>", "</CALL_OK>"))
        Assert.Equal("X", prvClient.ReadResponse(id))
    End Sub

    <Fact>
    Public Sub AClientThatClosesDuringItsReplyLeavesTheServerRunning()
        FunctionsProcessor.GetInstance.ProcessorEngine = New NameEngine
        For i As Integer = 1 To 100
            Using leaving As New ProtocolClient(prvPort)
                Dim id As Integer = leaving.NewFunctionId()
                ' A reply of two fragments, the second written after the client has gone.
                leaving.Request("<START_FUNC><ID>" & id & "</ID><FUNCTION_NAME>X</FUNCTION_NAME><PARAMETER><PARAM_NAME>A</PARAM_NAME><PARAM_VALUE>" & New String("a"c, 9700) & "</PARAM_VALUE></PARAMETER><END_FUNC>", "</CALL_OK>")
            End Using
        Next
        Thread.Sleep(500)
        Assert.Equal("Yb", prvClient.CallFunction("Y", "B", "b"))
    End Sub

    ''' <summary>
    ''' Answers every call with its function name and the values of its parameters.
    ''' </summary>
    Private Class NameEngine
        Implements IFunctionProcessorEngine
        Public Function ProcessFunction(ByVal clientIPAddress As String, ByVal functionName As String, ByVal params() As FunctionParameter) As FunctionProcessResponse Implements IFunctionProcessorEngine.ProcessFunction
            Return New FunctionProcessResponse(FunctionProcessResultType.Result_Ok, functionName & String.Concat(params.Select(Function(p) p.GetValue)))
        End Function
    End Class

    <Fact>
    Public Sub ACallWithoutFunctionNameIsCallErr()
        Dim id As Integer = prvClient.NewFunctionId()
        Assert.Equal("<CALL_ERR>" & id & "</CALL_ERR>", prvClient.Request("<START_FUNC><ID>" & id & "</ID><PARAMETER><PARAM_NAME>A</PARAM_NAME><PARAM_VALUE>1</PARAM_VALUE></PARAMETER><END_FUNC>", "</CALL_ERR>"))
        ' The call in error is gone: a later part for it names an unknown id.
        Assert.Equal("<ERROR>Invalid function id</ERROR>", prvClient.Request("<START_FRAG><ID>" & id & "</ID><SEQ_ID>2</SEQ_ID>X<END_FUNC>", "</ERROR>"))
    End Sub

    <Fact>
    Public Sub StopListenerClosesTheClients()
        Dim closed As Integer = 0
        AddHandler prvListener.ListenerClosed, Sub(sender) closed += 1
        prvClient.NewFunctionId()
        Assert.Equal(1, prvListener.GetTotalClients)
        prvListener.StopListener()
        Assert.Equal(0, prvListener.GetTotalClients)
        Assert.ThrowsAny(Of IO.IOException)(Function() prvClient.ReadUntil("never"))
        Assert.Equal(1, closed)

        ' Stopped and started again while the thread pool is too busy to end the stopped accept at once.
        Dim busy As New ManualResetEventSlim
        Dim workers, ports As Integer
        ThreadPool.GetMinThreads(workers, ports)
        For i As Integer = 1 To workers
            ThreadPool.QueueUserWorkItem(Sub(state) busy.Wait())
        Next
        prvListener.StartListener()
        prvListener.StopListener()
        prvListener.StartListener()
        busy.Set()
        Thread.Sleep(500)
        Using other As New ProtocolClient(prvPort)
            Assert.True(other.NewFunctionId() > 0)
        End Using
    End Sub
End Class
