<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMain
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.btnStart = New System.Windows.Forms.Button()
        Me.btnStop = New System.Windows.Forms.Button()
        Me.btnCli1Stop = New System.Windows.Forms.Button()
        Me.btnCli1Start = New System.Windows.Forms.Button()
        Me.btnCli2Stop = New System.Windows.Forms.Button()
        Me.btnCli2Start = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.txtCli1Send = New System.Windows.Forms.TextBox()
        Me.btnCli1Send = New System.Windows.Forms.Button()
        Me.txtCli1Response = New System.Windows.Forms.TextBox()
        Me.btnLServer = New System.Windows.Forms.Button()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'btnStart
        '
        Me.btnStart.Location = New System.Drawing.Point(12, 12)
        Me.btnStart.Name = "btnStart"
        Me.btnStart.Size = New System.Drawing.Size(75, 23)
        Me.btnStart.TabIndex = 0
        Me.btnStart.Text = "Server Start"
        Me.btnStart.UseVisualStyleBackColor = True
        '
        'btnStop
        '
        Me.btnStop.Location = New System.Drawing.Point(93, 12)
        Me.btnStop.Name = "btnStop"
        Me.btnStop.Size = New System.Drawing.Size(75, 23)
        Me.btnStop.TabIndex = 1
        Me.btnStop.Text = "Server Stop"
        Me.btnStop.UseVisualStyleBackColor = True
        '
        'btnCli1Stop
        '
        Me.btnCli1Stop.Location = New System.Drawing.Point(93, 41)
        Me.btnCli1Stop.Name = "btnCli1Stop"
        Me.btnCli1Stop.Size = New System.Drawing.Size(75, 23)
        Me.btnCli1Stop.TabIndex = 3
        Me.btnCli1Stop.Text = "Client1 Stop"
        Me.btnCli1Stop.UseVisualStyleBackColor = True
        '
        'btnCli1Start
        '
        Me.btnCli1Start.Location = New System.Drawing.Point(12, 41)
        Me.btnCli1Start.Name = "btnCli1Start"
        Me.btnCli1Start.Size = New System.Drawing.Size(75, 23)
        Me.btnCli1Start.TabIndex = 2
        Me.btnCli1Start.Text = "Client1 Start"
        Me.btnCli1Start.UseVisualStyleBackColor = True
        '
        'btnCli2Stop
        '
        Me.btnCli2Stop.Location = New System.Drawing.Point(3, 302)
        Me.btnCli2Stop.Name = "btnCli2Stop"
        Me.btnCli2Stop.Size = New System.Drawing.Size(84, 23)
        Me.btnCli2Stop.TabIndex = 5
        Me.btnCli2Stop.Text = "Client2 Stop"
        Me.btnCli2Stop.UseVisualStyleBackColor = True
        '
        'btnCli2Start
        '
        Me.btnCli2Start.Location = New System.Drawing.Point(93, 302)
        Me.btnCli2Start.Name = "btnCli2Start"
        Me.btnCli2Start.Size = New System.Drawing.Size(84, 23)
        Me.btnCli2Start.TabIndex = 4
        Me.btnCli2Start.Text = "Client2 Start"
        Me.btnCli2Start.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(14, 73)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(73, 13)
        Me.Label1.TabIndex = 6
        Me.Label1.Text = "Client 1 Send:"
        '
        'txtCli1Send
        '
        Me.txtCli1Send.Location = New System.Drawing.Point(93, 70)
        Me.txtCli1Send.Name = "txtCli1Send"
        Me.txtCli1Send.Size = New System.Drawing.Size(646, 20)
        Me.txtCli1Send.TabIndex = 7
        '
        'btnCli1Send
        '
        Me.btnCli1Send.Location = New System.Drawing.Point(745, 68)
        Me.btnCli1Send.Name = "btnCli1Send"
        Me.btnCli1Send.Size = New System.Drawing.Size(93, 23)
        Me.btnCli1Send.TabIndex = 8
        Me.btnCli1Send.Text = "Client1 Send"
        Me.btnCli1Send.UseVisualStyleBackColor = True
        '
        'txtCli1Response
        '
        Me.txtCli1Response.Location = New System.Drawing.Point(93, 96)
        Me.txtCli1Response.Multiline = True
        Me.txtCli1Response.Name = "txtCli1Response"
        Me.txtCli1Response.ReadOnly = True
        Me.txtCli1Response.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txtCli1Response.Size = New System.Drawing.Size(745, 196)
        Me.txtCli1Response.TabIndex = 9
        '
        'btnLServer
        '
        Me.btnLServer.Location = New System.Drawing.Point(240, 12)
        Me.btnLServer.Name = "btnLServer"
        Me.btnLServer.Size = New System.Drawing.Size(168, 23)
        Me.btnLServer.TabIndex = 10
        Me.btnLServer.Text = "Launch Server Window"
        Me.btnLServer.UseVisualStyleBackColor = True
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(240, 41)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(168, 23)
        Me.Button1.TabIndex = 11
        Me.Button1.Text = "Launch Client Window"
        Me.Button1.UseVisualStyleBackColor = True
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(850, 329)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.btnLServer)
        Me.Controls.Add(Me.txtCli1Response)
        Me.Controls.Add(Me.btnCli1Send)
        Me.Controls.Add(Me.txtCli1Send)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.btnCli2Stop)
        Me.Controls.Add(Me.btnCli2Start)
        Me.Controls.Add(Me.btnCli1Stop)
        Me.Controls.Add(Me.btnCli1Start)
        Me.Controls.Add(Me.btnStop)
        Me.Controls.Add(Me.btnStart)
        Me.Name = "frmMain"
        Me.Text = "Form1"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents btnStart As System.Windows.Forms.Button
    Friend WithEvents btnStop As System.Windows.Forms.Button
    Friend WithEvents btnCli1Stop As System.Windows.Forms.Button
    Friend WithEvents btnCli1Start As System.Windows.Forms.Button
    Friend WithEvents btnCli2Stop As System.Windows.Forms.Button
    Friend WithEvents btnCli2Start As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents txtCli1Send As System.Windows.Forms.TextBox
    Friend WithEvents btnCli1Send As System.Windows.Forms.Button
    Friend WithEvents txtCli1Response As System.Windows.Forms.TextBox
    Friend WithEvents btnLServer As System.Windows.Forms.Button
    Friend WithEvents Button1 As System.Windows.Forms.Button

End Class
