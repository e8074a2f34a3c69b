Imports System.Net.Sockets
Imports System.Text

''' <summary>
''' A client window: connects to a server, sends the text typed, and shows every reply read from the
''' socket, newest first, as frmMain's client 1 does.
''' </summary>
Public Class frmTCPClient
    Private prvClient As TcpClient
    Private prvBuffer(10 * 1024 - 1) As Byte

    Private Sub btnConnect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnConnect.Click
        Try
            prvClient = New TcpClient
            prvClient.Connect(txtAddress.Text.Trim, CInt(txtPort.Text.Trim))
            prvClient.GetStream().BeginRead(prvBuffer, 0, prvBuffer.Length, AddressOf ReadReply, prvClient)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Error:")
        End Try
    End Sub

    Private Sub btnDisconnect_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnDisconnect.Click
        If prvClient IsNot Nothing Then
            prvClient.Close()
        End If
        prvClient = Nothing
    End Sub

    Private Sub btnSend_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSend.Click
        Dim bf() As Byte = Encoding.UTF8.GetBytes(txtSend.Text.Trim())

        Try
            prvClient.GetStream().Write(bf, 0, bf.Length)
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical, "Error:")
        End Try
    End Sub

    ''' <summary>
    ''' Runs on a socket thread until the connection is closed; each read is shown as it came.
    ''' </summary>
    Private Sub ReadReply(ByVal result As IAsyncResult)
        Dim client As TcpClient = CType(result.AsyncState, TcpClient)
        Dim byteRead As Integer
        Dim msg As String

        Try
            byteRead = client.GetStream().EndRead(result)
            If byteRead = 0 Then Exit Sub
            msg = Encoding.UTF8.GetString(prvBuffer, 0, byteRead)
            client.GetStream().BeginRead(prvBuffer, 0, prvBuffer.Length, AddressOf ReadReply, client)
        Catch ex As Exception
            Exit Sub
        End Try
        BeginInvoke(New Action(Of String)(AddressOf ShowReply), msg)
    End Sub

    Private Sub ShowReply(ByVal whatMsg As String)
        txtResponse.Text = whatMsg & vbCrLf & txtResponse.Text
    End Sub
End Class
