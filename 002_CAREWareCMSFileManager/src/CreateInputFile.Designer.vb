<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class CreateInputFile
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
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

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lblServerAddress = New System.Windows.Forms.Label()
        Me.txtServerAddress = New System.Windows.Forms.TextBox()
        Me.lblPort = New System.Windows.Forms.Label()
        Me.txtPort = New System.Windows.Forms.TextBox()
        Me.ckUseTLS = New System.Windows.Forms.CheckBox()
        Me.lblUserName = New System.Windows.Forms.Label()
        Me.txtUserName = New System.Windows.Forms.TextBox()
        Me.lblPassword = New System.Windows.Forms.Label()
        Me.txtPassword = New System.Windows.Forms.TextBox()
        Me.lbl2Factor = New System.Windows.Forms.Label()
        Me.txt2Factor = New System.Windows.Forms.TextBox()
        Me.cmdConnect = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'lblServerAddress
        '
        Me.lblServerAddress.Location = New System.Drawing.Point(28, 20)
        Me.lblServerAddress.Name = "lblServerAddress"
        Me.lblServerAddress.Size = New System.Drawing.Size(100, 13)
        Me.lblServerAddress.TabIndex = 0
        Me.lblServerAddress.Text = "Server address:"
        '
        'txtServerAddress
        '
        Me.txtServerAddress.Location = New System.Drawing.Point(140, 17)
        Me.txtServerAddress.Name = "txtServerAddress"
        Me.txtServerAddress.Size = New System.Drawing.Size(220, 20)
        Me.txtServerAddress.TabIndex = 1
        '
        'lblPort
        '
        Me.lblPort.Location = New System.Drawing.Point(28, 46)
        Me.lblPort.Name = "lblPort"
        Me.lblPort.Size = New System.Drawing.Size(100, 13)
        Me.lblPort.TabIndex = 2
        Me.lblPort.Text = "Port:"
        '
        'txtPort
        '
        Me.txtPort.Location = New System.Drawing.Point(140, 43)
        Me.txtPort.Name = "txtPort"
        Me.txtPort.Size = New System.Drawing.Size(60, 20)
        Me.txtPort.TabIndex = 3
        '
        'ckUseTLS
        '
        Me.ckUseTLS.Location = New System.Drawing.Point(220, 45)
        Me.ckUseTLS.Name = "ckUseTLS"
        Me.ckUseTLS.Size = New System.Drawing.Size(80, 17)
        Me.ckUseTLS.TabIndex = 4
        Me.ckUseTLS.Text = "Use TLS"
        '
        'lblUserName
        '
        Me.lblUserName.Location = New System.Drawing.Point(28, 72)
        Me.lblUserName.Name = "lblUserName"
        Me.lblUserName.Size = New System.Drawing.Size(100, 13)
        Me.lblUserName.TabIndex = 5
        Me.lblUserName.Text = "User name:"
        '
        'txtUserName
        '
        Me.txtUserName.Location = New System.Drawing.Point(140, 69)
        Me.txtUserName.Name = "txtUserName"
        Me.txtUserName.Size = New System.Drawing.Size(220, 20)
        Me.txtUserName.TabIndex = 6
        '
        'lblPassword
        '
        Me.lblPassword.Location = New System.Drawing.Point(28, 98)
        Me.lblPassword.Name = "lblPassword"
        Me.lblPassword.Size = New System.Drawing.Size(100, 13)
        Me.lblPassword.TabIndex = 7
        Me.lblPassword.Text = "Password:"
        '
        'txtPassword
        '
        Me.txtPassword.Location = New System.Drawing.Point(140, 95)
        Me.txtPassword.Name = "txtPassword"
        Me.txtPassword.Size = New System.Drawing.Size(220, 20)
        Me.txtPassword.TabIndex = 8
        Me.txtPassword.UseSystemPasswordChar = True
        '
        'lbl2Factor
        '
        Me.lbl2Factor.Location = New System.Drawing.Point(28, 124)
        Me.lbl2Factor.Name = "lbl2Factor"
        Me.lbl2Factor.Size = New System.Drawing.Size(100, 13)
        Me.lbl2Factor.TabIndex = 9
        Me.lbl2Factor.Text = "Two-factor code:"
        '
        'txt2Factor
        '
        Me.txt2Factor.Location = New System.Drawing.Point(140, 121)
        Me.txt2Factor.Name = "txt2Factor"
        Me.txt2Factor.Size = New System.Drawing.Size(120, 20)
        Me.txt2Factor.TabIndex = 10
        '
        'cmdConnect
        '
        Me.cmdConnect.Location = New System.Drawing.Point(168, 156)
        Me.cmdConnect.Name = "cmdConnect"
        Me.cmdConnect.Size = New System.Drawing.Size(152, 40)
        Me.cmdConnect.TabIndex = 11
        Me.cmdConnect.Text = "Connect"
        '
        'CreateInputFile
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.AliceBlue
        Me.Controls.Add(Me.lblServerAddress)
        Me.Controls.Add(Me.txtServerAddress)
        Me.Controls.Add(Me.lblPort)
        Me.Controls.Add(Me.txtPort)
        Me.Controls.Add(Me.ckUseTLS)
        Me.Controls.Add(Me.lblUserName)
        Me.Controls.Add(Me.txtUserName)
        Me.Controls.Add(Me.lblPassword)
        Me.Controls.Add(Me.txtPassword)
        Me.Controls.Add(Me.lbl2Factor)
        Me.Controls.Add(Me.txt2Factor)
        Me.Controls.Add(Me.cmdConnect)
        Me.Name = "CreateInputFile"
        Me.Size = New System.Drawing.Size(502, 220)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblServerAddress As System.Windows.Forms.Label
    Friend WithEvents txtServerAddress As System.Windows.Forms.TextBox
    Friend WithEvents lblPort As System.Windows.Forms.Label
    Friend WithEvents txtPort As System.Windows.Forms.TextBox
    Friend WithEvents ckUseTLS As System.Windows.Forms.CheckBox
    Friend WithEvents lblUserName As System.Windows.Forms.Label
    Friend WithEvents txtUserName As System.Windows.Forms.TextBox
    Friend WithEvents lblPassword As System.Windows.Forms.Label
    Friend WithEvents txtPassword As System.Windows.Forms.TextBox
    Friend WithEvents lbl2Factor As System.Windows.Forms.Label
    Friend WithEvents txt2Factor As System.Windows.Forms.TextBox
    Friend WithEvents cmdConnect As System.Windows.Forms.Button

End Class
