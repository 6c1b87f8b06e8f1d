<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ftpUploader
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

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.lblFile = New System.Windows.Forms.Label()
        Me.txtFile = New System.Windows.Forms.TextBox()
        Me.cmdBrowse = New System.Windows.Forms.Button()
        Me.lblServer = New System.Windows.Forms.Label()
        Me.txtServer = New System.Windows.Forms.TextBox()
        Me.lblPort = New System.Windows.Forms.Label()
        Me.txtPort = New System.Windows.Forms.TextBox()
        Me.ckSecure = New System.Windows.Forms.CheckBox()
        Me.lblUser = New System.Windows.Forms.Label()
        Me.txtUser = New System.Windows.Forms.TextBox()
        Me.lblPassword = New System.Windows.Forms.Label()
        Me.txtPassword = New System.Windows.Forms.TextBox()
        Me.cmdUpload = New System.Windows.Forms.Button()
        Me.cmdClose = New System.Windows.Forms.Button()
        Me.lblStatus = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'lblFile
        '
        Me.lblFile.Location = New System.Drawing.Point(20, 20)
        Me.lblFile.Name = "lblFile"
        Me.lblFile.Size = New System.Drawing.Size(100, 13)
        Me.lblFile.TabIndex = 0
        Me.lblFile.Text = "File to upload:"
        '
        'txtFile
        '
        Me.txtFile.Location = New System.Drawing.Point(130, 17)
        Me.txtFile.Name = "txtFile"
        Me.txtFile.Size = New System.Drawing.Size(250, 20)
        Me.txtFile.TabIndex = 1
        '
        'cmdBrowse
        '
        Me.cmdBrowse.Location = New System.Drawing.Point(388, 17)
        Me.cmdBrowse.Name = "cmdBrowse"
        Me.cmdBrowse.Size = New System.Drawing.Size(32, 20)
        Me.cmdBrowse.TabIndex = 2
        Me.cmdBrowse.Text = "..."
        '
        'lblServer
        '
        Me.lblServer.Location = New System.Drawing.Point(20, 48)
        Me.lblServer.Name = "lblServer"
        Me.lblServer.Size = New System.Drawing.Size(100, 13)
        Me.lblServer.TabIndex = 3
        Me.lblServer.Text = "FTP server:"
        '
        'txtServer
        '
        Me.txtServer.Location = New System.Drawing.Point(130, 45)
        Me.txtServer.Name = "txtServer"
        Me.txtServer.Size = New System.Drawing.Size(250, 20)
        Me.txtServer.TabIndex = 4
        '
        'lblPort
        '
        Me.lblPort.Location = New System.Drawing.Point(20, 76)
        Me.lblPort.Name = "lblPort"
        Me.lblPort.Size = New System.Drawing.Size(100, 13)
        Me.lblPort.TabIndex = 5
        Me.lblPort.Text = "Port:"
        '
        'txtPort
        '
        Me.txtPort.Location = New System.Drawing.Point(130, 73)
        Me.txtPort.Name = "txtPort"
        Me.txtPort.Size = New System.Drawing.Size(60, 20)
        Me.txtPort.TabIndex = 6
        '
        'ckSecure
        '
        Me.ckSecure.Location = New System.Drawing.Point(210, 75)
        Me.ckSecure.Name = "ckSecure"
        Me.ckSecure.Size = New System.Drawing.Size(110, 17)
        Me.ckSecure.TabIndex = 7
        Me.ckSecure.Text = "Secure (TLS)"
        '
        'lblUser
        '
        Me.lblUser.Location = New System.Drawing.Point(20, 104)
        Me.lblUser.Name = "lblUser"
        Me.lblUser.Size = New System.Drawing.Size(100, 13)
        Me.lblUser.TabIndex = 8
        Me.lblUser.Text = "User:"
        '
        'txtUser
        '
        Me.txtUser.Location = New System.Drawing.Point(130, 101)
        Me.txtUser.Name = "txtUser"
        Me.txtUser.Size = New System.Drawing.Size(250, 20)
        Me.txtUser.TabIndex = 9
        '
        'lblPassword
        '
        Me.lblPassword.Location = New System.Drawing.Point(20, 132)
        Me.lblPassword.Name = "lblPassword"
        Me.lblPassword.Size = New System.Drawing.Size(100, 13)
        Me.lblPassword.TabIndex = 10
        Me.lblPassword.Text = "Password:"
        '
        'txtPassword
        '
        Me.txtPassword.Location = New System.Drawing.Point(130, 129)
        Me.txtPassword.Name = "txtPassword"
        Me.txtPassword.Size = New System.Drawing.Size(250, 20)
        Me.txtPassword.TabIndex = 11
        Me.txtPassword.UseSystemPasswordChar = True
        '
        'cmdUpload
        '
        Me.cmdUpload.Location = New System.Drawing.Point(130, 162)
        Me.cmdUpload.Name = "cmdUpload"
        Me.cmdUpload.Size = New System.Drawing.Size(100, 30)
        Me.cmdUpload.TabIndex = 12
        Me.cmdUpload.Text = "Upload"
        '
        'cmdClose
        '
        Me.cmdClose.Location = New System.Drawing.Point(240, 162)
        Me.cmdClose.Name = "cmdClose"
        Me.cmdClose.Size = New System.Drawing.Size(100, 30)
        Me.cmdClose.TabIndex = 13
        Me.cmdClose.Text = "Close"
        '
        'lblStatus
        '
        Me.lblStatus.Location = New System.Drawing.Point(20, 204)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(400, 40)
        Me.lblStatus.TabIndex = 14
        '
        'ftpUploader
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.AliceBlue
        Me.ClientSize = New System.Drawing.Size(440, 256)
        Me.Controls.Add(Me.lblFile)
        Me.Controls.Add(Me.txtFile)
        Me.Controls.Add(Me.cmdBrowse)
        Me.Controls.Add(Me.lblServer)
        Me.Controls.Add(Me.txtServer)
        Me.Controls.Add(Me.lblPort)
        Me.Controls.Add(Me.txtPort)
        Me.Controls.Add(Me.ckSecure)
        Me.Controls.Add(Me.lblUser)
        Me.Controls.Add(Me.txtUser)
        Me.Controls.Add(Me.lblPassword)
        Me.Controls.Add(Me.txtPassword)
        Me.Controls.Add(Me.cmdUpload)
        Me.Controls.Add(Me.cmdClose)
        Me.Controls.Add(Me.lblStatus)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "ftpUploader"
        Me.Text = "Upload File"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblFile As System.Windows.Forms.Label
    Friend WithEvents txtFile As System.Windows.Forms.TextBox
    Friend WithEvents cmdBrowse As System.Windows.Forms.Button
    Friend WithEvents lblServer As System.Windows.Forms.Label
    Friend WithEvents txtServer As System.Windows.Forms.TextBox
    Friend WithEvents lblPort As System.Windows.Forms.Label
    Friend WithEvents txtPort As System.Windows.Forms.TextBox
    Friend WithEvents ckSecure As System.Windows.Forms.CheckBox
    Friend WithEvents lblUser As System.Windows.Forms.Label
    Friend WithEvents txtUser As System.Windows.Forms.TextBox
    Friend WithEvents lblPassword As System.Windows.Forms.Label
    Friend WithEvents txtPassword As System.Windows.Forms.TextBox
    Friend WithEvents cmdUpload As System.Windows.Forms.Button
    Friend WithEvents cmdClose As System.Windows.Forms.Button
    Friend WithEvents lblStatus As System.Windows.Forms.Label

End Class
