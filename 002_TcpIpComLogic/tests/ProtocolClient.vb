Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports TcpIpComLogic
Imports Xunit

''' <summary>
''' A client of the tagged protocol, as the program's clients talk to it: one message sent, then
''' the replies read until the awaited text has come. Replies that arrive joined are kept for the
''' next read.
''' </summary>
Public Class ProtocolClient
    Implements IDisposable
    Private prvClient As TcpClient
    Private prvReceived As New StringBuilder

    Public Shared Function FreePort() As Integer
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim port As Integer = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        Return port
    End Function

    Public Sub New(ByVal whatPort As Integer)
        prvClient = New TcpClient("127.0.0.1", whatPort)
        prvClient.ReceiveTimeout = 15000
    End Sub

    Public Sub Send(ByVal whatText As String)
        Dim data As Byte() = Encoding.UTF8.GetBytes(whatText)
        prvClient.GetStream.Write(data, 0, data.Length)
    End Sub

    ''' <summary>
    ''' Returns what came up to and including whatEnd.
    ''' </summary>
    Public Function ReadUntil(ByVal whatEnd As String) As String
        Dim buffer(65535) As Byte
        Dim n As Integer
        Do While prvReceived.ToString.IndexOf(whatEnd) < 0
            n = prvClient.GetStream.Read(buffer, 0, buffer.Length)
            If n = 0 Then Throw New IO.EndOfStreamException("Connection closed after: " & prvReceived.ToString)
            prvReceived.Append(Encoding.UTF8.GetString(buffer, 0, n))
        Loop
        Dim received As String = prvReceived.ToString
        Dim upTo As Integer = received.IndexOf(whatEnd) + whatEnd.Length
        prvReceived.Remove(0, upTo)
        Return received.Substring(0, upTo)
    End Function

    Public Function Request(ByVal whatText As String, ByVal whatEnd As String) As String
        Send(whatText)
        Return ReadUntil(whatEnd)
    End Function

    Public Function NewFunctionId() As Integer
        Dim reply As String = Request(FunctionIdRequest, FunctionIdReturnEnd)
        Return CInt(GetValueBetweenTags(reply, FunctionIdReturnStart, FunctionIdReturnEnd, True, False, False))
    End Function

    ''' <summary>
    ''' Sends a call with its parameters as name and value pairs, in fragments of 8000 characters
    ''' when it is longer, waits for CALL_OK and returns the reply's body, its fragments put together.
    ''' </summary>
    Public Function CallFunction(ByVal whatName As String, ParamArray nameValuePairs() As String) As String
        Dim id As Integer = NewFunctionId()
        Dim body As New StringBuilder(FunctionNameStart & whatName & FunctionNameEnd)
        Dim part As String
        For i As Integer = 0 To nameValuePairs.Length - 1 Step 2
            body.Append(FunctionParamStart & FunctionParamNameStart & nameValuePairs(i) & FunctionParamNameEnd &
                        FunctionParamValueStart & nameValuePairs(i + 1) & FunctionParamValueEnd & FunctionParamEnd)
        Next
        For seq As Integer = 1 To (body.Length + 7999) \ 8000
            part = body.ToString((seq - 1) * 8000, Math.Min(8000, body.Length - (seq - 1) * 8000))
            If seq = 1 Then
                part = StartFunctionMsgHeader & Function_Id & id & End_Function_Id & part
            Else
                Threading.Thread.Sleep(200)
                part = StartFragmentMsgHeader & Function_Id & id & End_Function_Id & Sequence_Id & seq & End_Sequence_Id & part
            End If
            If seq * 8000 < body.Length Then
                Send(part & EndFragmentMsgHeader)
            Else
                Assert.Equal(FunctionCallOkStart & id & FunctionCallOkEnd, Request(part & EndFunctionMsgHeader, FunctionCallOkEnd))
            End If
        Next
        Return ReadResponse(id)
    End Function

    ''' <summary>
    ''' Reads a reply, checking each fragment's header, and returns its body.
    ''' </summary>
    Public Function ReadResponse(ByVal whatId As Integer) As String
        Dim body As New StringBuilder
        Dim fragment As String = ReadUntil(EndResponseMsgHeader)
        Dim header As String = StartResponseMsgHeader & Function_Id & whatId & End_Function_Id
        Dim seq As Integer = 1
        Assert.StartsWith(header, fragment)
        fragment = fragment.Substring(header.Length, fragment.Length - header.Length - EndResponseMsgHeader.Length)
        For Each part As String In fragment.Split(New String() {EndResponseFragmentMsgHeader}, StringSplitOptions.None)
            If seq > 1 Then
                header = StartResponseFragmentMsgHeader & Function_Id & whatId & End_Function_Id & Sequence_Id & seq & End_Sequence_Id
                Assert.StartsWith(header, part)
                part = part.Substring(header.Length)
            End If
            body.Append(part)
            seq += 1
        Next
        Return body.ToString
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        prvClient.Close()
    End Sub
End Class

''' <summary>
''' A test with a listener on a free port of 127.0.0.1 and one client connected to it.
''' </summary>
Public MustInherit Class ListenerTest
    Implements IDisposable
    Protected prvPort As Integer = ProtocolClient.FreePort()
    Protected prvListener As New TCPIPListener("127.0.0.1", prvPort)
    Protected prvClient As ProtocolClient

    Protected Sub New()
        prvListener.StartListener()
        prvClient = New ProtocolClient(prvPort)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        prvClient.Dispose()
        If prvListener.IsStarted Then prvListener.StopListener()
    End Sub
End Class
