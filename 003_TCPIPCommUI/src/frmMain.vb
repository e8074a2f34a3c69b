Imports System.Net.Sockets
Imports TcpIpComLogic
Imports System.Text

Public Class frmMain
    Private prvListener As TCPIPListener
    Private prvCli1 As TcpClient
    Private prvCli2 As TcpClient
    ''' <summary>
    ''' Receive buffer for client 1's pending read, replaced by a new array after each message so
    ''' the next read fills a fresh buffer.
    ''' </summary>
    Private prvBufferC1() As Byte
    Private prvBufferSize As Integer
    ''' <summary>
    ''' Carries a received message from the socket thread to WriteCli1Response on the UI thread, and
    ''' is cleared once shown.
    ''' </summary>
    Private prvCliRespMsg As String
    Private prvEngine As ExchangeFunctionProcessorEngine


    Private Sub btnStart_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnStart.Click
        prvListener.StartListener()
    End Sub

    Public Sub New()

        InitializeComponent()
        ' Listens on loopback port 3000, the endpoint both clients connect to, but accepts nothing
        ' until Start is clicked.
        prvListener = New TCPIPListener("127.0.0.1", 3000)
        ' 10 * 1024 = 10240 bytes, so indices run from 0 to 10239; a longer message arrives over
        ' several reads and is shown as several entries.
        prvBufferSize = 10 * 1024
        ReDim prvBufferC1(0 To prvBufferSize - 1)
        prvCli1 = New TcpClient()
        prvCli2 = New TcpClient()
        prvCliRespMsg = ""

    End Sub
    Private Sub btnStop_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnStop.Click
        prvListener.StopListener()
    End Sub

    Private Sub btnCli1Start_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCli1Start.Click
        ' Catch ex below stores any exception in this local, so it stays Nothing exactly when
        ' Connect succeeds.
        Dim ex As Exception

        ' A closed or disconnected TcpClient cannot connect again, so it is replaced by a new one
        ' before Connect.
        If prvCli1 Is Nothing OrElse Not prvCli1.Connected Then
            If prvCli1 IsNot Nothing Then prvCli1.Close()
            prvCli1 = New TcpClient
        End If

        Try
            prvCli1.Connect("127.0.0.1", 3000)
        Catch ex
        End Try

        If ex IsNot Nothing Then
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Error:")
        Else
            ' Starts the read chain: each completion in ReadClient1Buffer shows the data and
            ' issues the next BeginRead.
            prvCli1.GetStream().BeginRead(prvBufferC1, 0, prvBufferC1.Length, AddressOf ReadClient1Buffer, Nothing)
        End If

    End Sub

    Private Sub ReadClient1Buffer(ByVal result As IAsyncResult)
        Dim byteRead As Integer
        Dim msg As String

        ' Client1 Stop sets prvCli1 to Nothing, so a callback arriving afterwards ends the chain
        ' here.
        If prvCli1 Is Nothing OrElse Not prvCli1.Connected Then
            Return
        End If

        ' Client1 Stop closes the client while this read is pending; the read then ends in an
        ' exception, which must not escape this socket thread.
        Try
            byteRead = prvCli1.GetStream().EndRead(result)
            ' The server has closed the connection: so does client 1, and Client1 Start connects anew.
            If byteRead = 0 Then prvCli1.Close()
        Catch ex As Exception
            Return
        End Try

        If byteRead = 0 Then
            Return
        End If

        ' Only the byteRead bytes just received are decoded, not the whole buffer.
        msg = Encoding.UTF8.GetString(prvBufferC1, 0, byteRead)
        ReDim prvBufferC1(0 To prvBufferSize - 1)

        prvCliRespMsg = msg
        ' Invoke blocks this socket thread until WriteCli1Response has run on the UI thread, which
        ' is the only thread allowed to touch the text box.
        Me.Invoke(New MethodInvoker(AddressOf WriteCli1Response))
        ' The next read starts once this message is shown, so no later one can take its place.
        Try
            prvCli1.GetStream().BeginRead(prvBufferC1, 0, prvBufferC1.Length, AddressOf Me.ReadClient1Buffer, Nothing)
        Catch ex As Exception
            ' Client1 Stop ran meanwhile
        End Try
        Return

    End Sub

    Private Sub WriteCli1Response()
        ' The newest message goes on top, above earlier ones.
        txtCli1Response.Text = prvCliRespMsg & vbCrLf & txtCli1Response.Text
        prvCliRespMsg = ""
    End Sub
    Private Sub btnCli1Stop_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCli1Stop.Click
        If prvCli1 IsNot Nothing Then
            prvCli1.Close()
        End If
        ' Nothing marks client 1 as stopped for ReadClient1Buffer and for the next Client1 Start.
        prvCli1 = Nothing
    End Sub

    Private Sub btnCli2Start_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCli2Start.Click
        Dim ex As Exception

        ' Unlike client 1, an existing client that has closed is reused here as it is.
        If prvCli2 Is Nothing Then
            prvCli2 = New TcpClient
        End If

        Try
            ' No read is started for client 2, so data sent to it is never shown.
            prvCli2.Connect("127.0.0.1", 3000)
        Catch ex

        End Try

        If ex IsNot Nothing Then
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Error:")
        Else

        End If
    End Sub

    Private Sub btnCli2Stop_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCli2Stop.Click
        If prvCli2 IsNot Nothing Then
            prvCli2.Close()
        End If
        prvCli2 = Nothing
    End Sub

    Private Sub btnCli1Send_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCli1Send.Click
        Dim bf() As Byte
        ' Sends the trimmed text as raw UTF-8 with no length prefix or terminator; if client 1 is
        ' Nothing or not connected, the resulting exception is shown in a message box.
        bf = Encoding.UTF8.GetBytes(txtCli1Send.Text.Trim())

        Try
            prvCli1.GetStream().Write(bf, 0, bf.Length)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Error:")
        End Try

    End Sub

    Private Sub btnLServer_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnLServer.Click
        Dim frm As New frmTCPServer

        frm.Show()
    End Sub

    Private Sub frmMain_Shown(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Shown
        prvEngine = New ExchangeFunctionProcessorEngine
        ' Installs the engine on the shared FunctionsProcessor instance when the form is first
        ' shown.
        FunctionsProcessor.GetInstance().ProcessorEngine = prvEngine
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Dim frm As New frmTCPClient

        frm.Show()

    End Sub
End Class
