<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
    ''' <summary>
    ''' Required designer variable.
    ''' </summary>
    Private components As System.ComponentModel.IContainer

    ''' <summary>
    ''' Clean up any resources being used.
    ''' </summary>
    ''' <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(disposing As Boolean)
        Try
            If disposing AndAlso (Not components Is Nothing) Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

#Region "Windows Form Designer generated code"

    ''' <summary>
    ''' Required method for Designer support - do not modify
    ''' the contents of this method with the code editor.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.btnStopServer = New System.Windows.Forms.Button()
        Me.btnStartServer = New System.Windows.Forms.Button()
        Me.btnExit = New System.Windows.Forms.Button()
        Me.tb104At = New System.Windows.Forms.TextBox()
        Me.label8 = New System.Windows.Forms.Label()
        Me.tb104Status = New System.Windows.Forms.TextBox()
        Me.label9 = New System.Windows.Forms.Label()
        Me.tb103At = New System.Windows.Forms.TextBox()
        Me.label6 = New System.Windows.Forms.Label()
        Me.tb103Status = New System.Windows.Forms.TextBox()
        Me.label7 = New System.Windows.Forms.Label()
        Me.tb102At = New System.Windows.Forms.TextBox()
        Me.label4 = New System.Windows.Forms.Label()
        Me.tb102Status = New System.Windows.Forms.TextBox()
        Me.label5 = New System.Windows.Forms.Label()
        Me.tb101At = New System.Windows.Forms.TextBox()
        Me.label3 = New System.Windows.Forms.Label()
        Me.tb101Status = New System.Windows.Forms.TextBox()
        Me.label2 = New System.Windows.Forms.Label()
        Me.label1 = New System.Windows.Forms.Label()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.SuspendLayout()
        '
        'btnStopServer
        '
        Me.btnStopServer.Location = New System.Drawing.Point(162, 175)
        Me.btnStopServer.Name = "btnStopServer"
        Me.btnStopServer.Size = New System.Drawing.Size(108, 23)
        Me.btnStopServer.TabIndex = 39
        Me.btnStopServer.Text = "Stop Server"
        Me.btnStopServer.UseVisualStyleBackColor = True
        '
        'btnStartServer
        '
        Me.btnStartServer.Location = New System.Drawing.Point(27, 175)
        Me.btnStartServer.Name = "btnStartServer"
        Me.btnStartServer.Size = New System.Drawing.Size(108, 23)
        Me.btnStartServer.TabIndex = 38
        Me.btnStartServer.Text = "Start Server"
        Me.btnStartServer.UseVisualStyleBackColor = True
        '
        'btnExit
        '
        Me.btnExit.Location = New System.Drawing.Point(505, 175)
        Me.btnExit.Name = "btnExit"
        Me.btnExit.Size = New System.Drawing.Size(75, 23)
        Me.btnExit.TabIndex = 37
        Me.btnExit.Text = "Exit"
        Me.btnExit.UseVisualStyleBackColor = True
        '
        'tb104At
        '
        Me.tb104At.Location = New System.Drawing.Point(187, 142)
        Me.tb104At.Name = "tb104At"
        Me.tb104At.Size = New System.Drawing.Size(393, 20)
        Me.tb104At.TabIndex = 36
        '
        'label8
        '
        Me.label8.AutoSize = True
        Me.label8.Location = New System.Drawing.Point(162, 145)
        Me.label8.Name = "label8"
        Me.label8.Size = New System.Drawing.Size(20, 13)
        Me.label8.TabIndex = 35
        Me.label8.Text = "At:"
        '
        'tb104Status
        '
        Me.tb104Status.Location = New System.Drawing.Point(58, 142)
        Me.tb104Status.Name = "tb104Status"
        Me.tb104Status.Size = New System.Drawing.Size(77, 20)
        Me.tb104Status.TabIndex = 34
        '
        'label9
        '
        Me.label9.AutoSize = True
        Me.label9.Location = New System.Drawing.Point(24, 145)
        Me.label9.Name = "label9"
        Me.label9.Size = New System.Drawing.Size(28, 13)
        Me.label9.TabIndex = 33
        Me.label9.Text = "104:"
        '
        'tb103At
        '
        Me.tb103At.Location = New System.Drawing.Point(187, 116)
        Me.tb103At.Name = "tb103At"
        Me.tb103At.Size = New System.Drawing.Size(393, 20)
        Me.tb103At.TabIndex = 32
        '
        'label6
        '
        Me.label6.AutoSize = True
        Me.label6.Location = New System.Drawing.Point(162, 119)
        Me.label6.Name = "label6"
        Me.label6.Size = New System.Drawing.Size(20, 13)
        Me.label6.TabIndex = 31
        Me.label6.Text = "At:"
        '
        'tb103Status
        '
        Me.tb103Status.Location = New System.Drawing.Point(58, 116)
        Me.tb103Status.Name = "tb103Status"
        Me.tb103Status.Size = New System.Drawing.Size(77, 20)
        Me.tb103Status.TabIndex = 30
        '
        'label7
        '
        Me.label7.AutoSize = True
        Me.label7.Location = New System.Drawing.Point(24, 119)
        Me.label7.Name = "label7"
        Me.label7.Size = New System.Drawing.Size(28, 13)
        Me.label7.TabIndex = 29
        Me.label7.Text = "103:"
        '
        'tb102At
        '
        Me.tb102At.Location = New System.Drawing.Point(187, 90)
        Me.tb102At.Name = "tb102At"
        Me.tb102At.Size = New System.Drawing.Size(393, 20)
        Me.tb102At.TabIndex = 28
        '
        'label4
        '
        Me.label4.AutoSize = True
        Me.label4.Location = New System.Drawing.Point(162, 93)
        Me.label4.Name = "label4"
        Me.label4.Size = New System.Drawing.Size(20, 13)
        Me.label4.TabIndex = 27
        Me.label4.Text = "At:"
        '
        'tb102Status
        '
        Me.tb102Status.Location = New System.Drawing.Point(58, 90)
        Me.tb102Status.Name = "tb102Status"
        Me.tb102Status.Size = New System.Drawing.Size(77, 20)
        Me.tb102Status.TabIndex = 26
        '
        'label5
        '
        Me.label5.AutoSize = True
        Me.label5.Location = New System.Drawing.Point(24, 93)
        Me.label5.Name = "label5"
        Me.label5.Size = New System.Drawing.Size(28, 13)
        Me.label5.TabIndex = 25
        Me.label5.Text = "102:"
        '
        'tb101At
        '
        Me.tb101At.Location = New System.Drawing.Point(187, 64)
        Me.tb101At.Name = "tb101At"
        Me.tb101At.Size = New System.Drawing.Size(393, 20)
        Me.tb101At.TabIndex = 24
        '
        'label3
        '
        Me.label3.AutoSize = True
        Me.label3.Location = New System.Drawing.Point(162, 67)
        Me.label3.Name = "label3"
        Me.label3.Size = New System.Drawing.Size(20, 13)
        Me.label3.TabIndex = 23
        Me.label3.Text = "At:"
        '
        'tb101Status
        '
        Me.tb101Status.Location = New System.Drawing.Point(58, 64)
        Me.tb101Status.Name = "tb101Status"
        Me.tb101Status.Size = New System.Drawing.Size(77, 20)
        Me.tb101Status.TabIndex = 22
        '
        'label2
        '
        Me.label2.AutoSize = True
        Me.label2.Location = New System.Drawing.Point(24, 67)
        Me.label2.Name = "label2"
        Me.label2.Size = New System.Drawing.Size(28, 13)
        Me.label2.TabIndex = 21
        Me.label2.Text = "101:"
        '
        'label1
        '
        Me.label1.AutoSize = True
        Me.label1.Location = New System.Drawing.Point(11, 15)
        Me.label1.Name = "label1"
        Me.label1.Size = New System.Drawing.Size(496, 13)
        Me.label1.TabIndex = 20
        Me.label1.Text = "This demo shows you how to develop a SIP registration server. Add 4 extensions, a" & _
    "nd show their status."
        '
        'Timer1
        '
        Me.Timer1.Interval = 200
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0F, 13.0F)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(596, 211)
        Me.Controls.Add(Me.btnStopServer)
        Me.Controls.Add(Me.btnStartServer)
        Me.Controls.Add(Me.btnExit)
        Me.Controls.Add(Me.tb104At)
        Me.Controls.Add(Me.label8)
        Me.Controls.Add(Me.tb104Status)
        Me.Controls.Add(Me.label9)
        Me.Controls.Add(Me.tb103At)
        Me.Controls.Add(Me.label6)
        Me.Controls.Add(Me.tb103Status)
        Me.Controls.Add(Me.label7)
        Me.Controls.Add(Me.tb102At)
        Me.Controls.Add(Me.label4)
        Me.Controls.Add(Me.tb102Status)
        Me.Controls.Add(Me.label5)
        Me.Controls.Add(Me.tb101At)
        Me.Controls.Add(Me.label3)
        Me.Controls.Add(Me.tb101Status)
        Me.Controls.Add(Me.label2)
        Me.Controls.Add(Me.label1)
        Me.Name = "Form1"
        Me.Text = "PeltaRen SIP SDK - VB.NET SIP Registration Server Sample"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

#End Region

    Private WithEvents btnStopServer As System.Windows.Forms.Button
    Private WithEvents btnStartServer As System.Windows.Forms.Button
    Private WithEvents btnExit As System.Windows.Forms.Button
    Private WithEvents tb104At As System.Windows.Forms.TextBox
    Private WithEvents label8 As System.Windows.Forms.Label
    Private WithEvents tb104Status As System.Windows.Forms.TextBox
    Private WithEvents label9 As System.Windows.Forms.Label
    Private WithEvents tb103At As System.Windows.Forms.TextBox
    Private WithEvents label6 As System.Windows.Forms.Label
    Private WithEvents tb103Status As System.Windows.Forms.TextBox
    Private WithEvents label7 As System.Windows.Forms.Label
    Private WithEvents tb102At As System.Windows.Forms.TextBox
    Private WithEvents label4 As System.Windows.Forms.Label
    Private WithEvents tb102Status As System.Windows.Forms.TextBox
    Private WithEvents label5 As System.Windows.Forms.Label
    Private WithEvents tb101At As System.Windows.Forms.TextBox
    Private WithEvents label3 As System.Windows.Forms.Label
    Private WithEvents tb101Status As System.Windows.Forms.TextBox
    Private WithEvents label2 As System.Windows.Forms.Label
    Private WithEvents label1 As System.Windows.Forms.Label
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
End Class
