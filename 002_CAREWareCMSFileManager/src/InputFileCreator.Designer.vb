<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class InputFileCreator
    Inherits ScreenGrabForm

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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(InputFileCreator))
        Me.Panel2 = New System.Windows.Forms.Panel()
        Me.lnkSettings = New System.Windows.Forms.LinkLabel()
        Me.lnkUploadFile = New System.Windows.Forms.LinkLabel()
        Me.lnkExit = New System.Windows.Forms.LinkLabel()
        Me.PictureBox2 = New System.Windows.Forms.PictureBox()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.lnkImportResponse = New System.Windows.Forms.LinkLabel()
        Me.lnkCreateInput = New System.Windows.Forms.LinkLabel()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Panel1 = New System.Windows.Forms.Panel()
        Me.CreateInputFile1 = New CAREWare_CMS_File_Manager.CreateInputFile()
        Me.lblFunction = New System.Windows.Forms.Label()
        Me.ImportResponseFile1 = New CAREWare_CMS_File_Manager.ImportResponseFile()
        Me.cmdCreateFile = New System.Windows.Forms.Button()
        Me.txtCWFile = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.cmdFileLookup = New System.Windows.Forms.Button()
        Me.lnkWriteToFile = New System.Windows.Forms.LinkLabel()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.ImageList1 = New System.Windows.Forms.ImageList(Me.components)
        Me.Panel3 = New System.Windows.Forms.Panel()
        Me.Listbox1 = New System.Windows.Forms.ListBox()
        Me.Panel4 = New System.Windows.Forms.Panel()
        Me.Panel5 = New System.Windows.Forms.Panel()
        Me.Panel2.SuspendLayout()
        CType(Me.PictureBox2, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.Panel1.SuspendLayout()
        Me.Panel3.SuspendLayout()
        Me.Panel4.SuspendLayout()
        Me.Panel5.SuspendLayout()
        Me.SuspendLayout()
        '
        'Panel2
        '
        Me.Panel2.BackColor = System.Drawing.Color.AliceBlue
        Me.Panel2.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Panel2.Controls.Add(Me.lnkSettings)
        Me.Panel2.Controls.Add(Me.lnkUploadFile)
        Me.Panel2.Controls.Add(Me.lnkExit)
        Me.Panel2.Controls.Add(Me.PictureBox2)
        Me.Panel2.Controls.Add(Me.PictureBox1)
        Me.Panel2.Controls.Add(Me.lnkImportResponse)
        Me.Panel2.Controls.Add(Me.lnkCreateInput)
        Me.Panel2.Controls.Add(Me.Label4)
        Me.Panel2.Dock = System.Windows.Forms.DockStyle.Left
        Me.Panel2.Location = New System.Drawing.Point(0, 0)
        Me.Panel2.Name = "Panel2"
        Me.Panel2.Size = New System.Drawing.Size(176, 520)
        Me.Panel2.TabIndex = 0
        '
        'lnkSettings
        '
        Me.lnkSettings.AutoSize = True
        Me.lnkSettings.Location = New System.Drawing.Point(16, 137)
        Me.lnkSettings.Name = "lnkSettings"
        Me.lnkSettings.Size = New System.Drawing.Size(91, 13)
        Me.lnkSettings.TabIndex = 30
        Me.lnkSettings.TabStop = True
        Me.lnkSettings.Text = "Input File Settings"
        '
        'lnkUploadFile
        '
        Me.lnkUploadFile.AutoSize = True
        Me.lnkUploadFile.Location = New System.Drawing.Point(16, 93)
        Me.lnkUploadFile.Name = "lnkUploadFile"
        Me.lnkUploadFile.Size = New System.Drawing.Size(60, 13)
        Me.lnkUploadFile.TabIndex = 11
        Me.lnkUploadFile.TabStop = True
        Me.lnkUploadFile.Text = "Upload File"
        '
        'lnkExit
        '
        Me.lnkExit.AutoSize = True
        Me.lnkExit.Location = New System.Drawing.Point(16, 173)
        Me.lnkExit.Name = "lnkExit"
        Me.lnkExit.Size = New System.Drawing.Size(24, 13)
        Me.lnkExit.TabIndex = 2
        Me.lnkExit.TabStop = True
        Me.lnkExit.Text = "Exit"
        '
        'PictureBox2
        '
        Me.PictureBox2.BackgroundImage = Global.CAREWare_CMS_File_Manager.My.Resources.Resources.Disconnected
        Me.PictureBox2.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.PictureBox2.Location = New System.Drawing.Point(136, 404)
        Me.PictureBox2.Name = "PictureBox2"
        Me.PictureBox2.Size = New System.Drawing.Size(20, 20)
        Me.PictureBox2.TabIndex = 10
        Me.PictureBox2.TabStop = False
        '
        'PictureBox1
        '
        Me.PictureBox1.Image = Global.CAREWare_CMS_File_Manager.My.Resources.Resources.Connected
        Me.PictureBox1.Location = New System.Drawing.Point(136, 404)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(20, 20)
        Me.PictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.PictureBox1.TabIndex = 9
        Me.PictureBox1.TabStop = False
        '
        'lnkImportResponse
        '
        Me.lnkImportResponse.AutoSize = True
        Me.lnkImportResponse.Location = New System.Drawing.Point(16, 56)
        Me.lnkImportResponse.Name = "lnkImportResponse"
        Me.lnkImportResponse.Size = New System.Drawing.Size(132, 13)
        Me.lnkImportResponse.TabIndex = 1
        Me.lnkImportResponse.TabStop = True
        Me.lnkImportResponse.Text = "Import CMS Response File"
        '
        'lnkCreateInput
        '
        Me.lnkCreateInput.AutoSize = True
        Me.lnkCreateInput.Location = New System.Drawing.Point(16, 20)
        Me.lnkCreateInput.Name = "lnkCreateInput"
        Me.lnkCreateInput.Size = New System.Drawing.Size(110, 13)
        Me.lnkCreateInput.TabIndex = 0
        Me.lnkCreateInput.TabStop = True
        Me.lnkCreateInput.Text = "Create CMS Input File"
        '
        'Label4
        '
        Me.Label4.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(14, 408)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(121, 13)
        Me.Label4.TabIndex = 4
        Me.Label4.Text = "CAREWare connection:"
        '
        'Panel1
        '
        Me.Panel1.BackColor = System.Drawing.Color.AliceBlue
        Me.Panel1.Controls.Add(Me.CreateInputFile1)
        Me.Panel1.Controls.Add(Me.lblFunction)
        Me.Panel1.Controls.Add(Me.ImportResponseFile1)
        Me.Panel1.Controls.Add(Me.cmdCreateFile)
        Me.Panel1.Controls.Add(Me.txtCWFile)
        Me.Panel1.Controls.Add(Me.Label1)
        Me.Panel1.Controls.Add(Me.cmdFileLookup)
        Me.Panel1.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel1.Location = New System.Drawing.Point(0, 0)
        Me.Panel1.Name = "Panel1"
        Me.Panel1.Size = New System.Drawing.Size(505, 266)
        Me.Panel1.TabIndex = 14
        '
        'CreateInputFile1
        '
        Me.CreateInputFile1.BackColor = System.Drawing.Color.AliceBlue
        Me.CreateInputFile1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.CreateInputFile1.fileCreator = Nothing
        Me.CreateInputFile1.Location = New System.Drawing.Point(0, 0)
        Me.CreateInputFile1.Name = "CreateInputFile1"
        Me.CreateInputFile1.Size = New System.Drawing.Size(505, 266)
        Me.CreateInputFile1.TabIndex = 1
        '
        'lblFunction
        '
        Me.lblFunction.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.lblFunction.AutoSize = True
        Me.lblFunction.Font = New System.Drawing.Font("Microsoft Sans Serif", 11.0!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblFunction.Location = New System.Drawing.Point(9, 8)
        Me.lblFunction.Name = "lblFunction"
        Me.lblFunction.Size = New System.Drawing.Size(173, 18)
        Me.lblFunction.TabIndex = 6
        Me.lblFunction.Text = "Create CMS Input File"
        '
        'ImportResponseFile1
        '
        Me.ImportResponseFile1.BackColor = System.Drawing.Color.AliceBlue
        Me.ImportResponseFile1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ImportResponseFile1.fileCreator = Nothing
        Me.ImportResponseFile1.Location = New System.Drawing.Point(0, 0)
        Me.ImportResponseFile1.Name = "ImportResponseFile1"
        Me.ImportResponseFile1.Size = New System.Drawing.Size(505, 266)
        Me.ImportResponseFile1.TabIndex = 17
        Me.ImportResponseFile1.Visible = False
        '
        'cmdCreateFile
        '
        Me.cmdCreateFile.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.cmdCreateFile.Location = New System.Drawing.Point(173, 124)
        Me.cmdCreateFile.Name = "cmdCreateFile"
        Me.cmdCreateFile.Size = New System.Drawing.Size(152, 40)
        Me.cmdCreateFile.TabIndex = 5
        Me.cmdCreateFile.Text = "Create File"
        Me.cmdCreateFile.UseVisualStyleBackColor = True
        '
        'txtCWFile
        '
        Me.txtCWFile.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.txtCWFile.Location = New System.Drawing.Point(25, 76)
        Me.txtCWFile.Name = "txtCWFile"
        Me.txtCWFile.Size = New System.Drawing.Size(412, 20)
        Me.txtCWFile.TabIndex = 2
        '
        'Label1
        '
        Me.Label1.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(27, 60)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(98, 13)
        Me.Label1.TabIndex = 1
        Me.Label1.Text = "File Save Location:"
        '
        'cmdFileLookup
        '
        Me.cmdFileLookup.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.cmdFileLookup.Location = New System.Drawing.Point(445, 76)
        Me.cmdFileLookup.Name = "cmdFileLookup"
        Me.cmdFileLookup.Size = New System.Drawing.Size(32, 19)
        Me.cmdFileLookup.TabIndex = 3
        Me.cmdFileLookup.Text = "..."
        Me.cmdFileLookup.UseVisualStyleBackColor = True
        '
        'lnkWriteToFile
        '
        Me.lnkWriteToFile.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lnkWriteToFile.AutoSize = True
        Me.lnkWriteToFile.Location = New System.Drawing.Point(425, 4)
        Me.lnkWriteToFile.Name = "lnkWriteToFile"
        Me.lnkWriteToFile.Size = New System.Drawing.Size(77, 13)
        Me.lnkWriteToFile.TabIndex = 5
        Me.lnkWriteToFile.TabStop = True
        Me.lnkWriteToFile.Text = "Write log to file"
        '
        'Label3
        '
        Me.Label3.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(4, 4)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(59, 13)
        Me.Label3.TabIndex = 8
        Me.Label3.Text = "Event Log:"
        '
        'ImageList1
        '
        Me.ImageList1.ImageStream = CType(resources.GetObject("ImageList1.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.ImageList1.TransparentColor = System.Drawing.Color.Transparent
        Me.ImageList1.Images.SetKeyName(0, "Connected.gif")
        Me.ImageList1.Images.SetKeyName(1, "Connected.jpg")
        '
        'Panel3
        '
        Me.Panel3.Controls.Add(Me.Listbox1)
        Me.Panel3.Controls.Add(Me.Panel4)
        Me.Panel3.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel3.Location = New System.Drawing.Point(0, 266)
        Me.Panel3.Name = "Panel3"
        Me.Panel3.Size = New System.Drawing.Size(505, 254)
        Me.Panel3.TabIndex = 16
        '
        'Listbox1
        '
        Me.Listbox1.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.Listbox1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Listbox1.FormattingEnabled = True
        Me.Listbox1.Location = New System.Drawing.Point(0, 20)
        Me.Listbox1.Name = "Listbox1"
        Me.Listbox1.Size = New System.Drawing.Size(505, 234)
        Me.Listbox1.TabIndex = 0
        '
        'Panel4
        '
        Me.Panel4.BackColor = System.Drawing.Color.AliceBlue
        Me.Panel4.Controls.Add(Me.Label3)
        Me.Panel4.Controls.Add(Me.lnkWriteToFile)
        Me.Panel4.Dock = System.Windows.Forms.DockStyle.Top
        Me.Panel4.Location = New System.Drawing.Point(0, 0)
        Me.Panel4.Name = "Panel4"
        Me.Panel4.Size = New System.Drawing.Size(505, 20)
        Me.Panel4.TabIndex = 0
        '
        'Panel5
        '
        Me.Panel5.Controls.Add(Me.Panel3)
        Me.Panel5.Controls.Add(Me.Panel1)
        Me.Panel5.Dock = System.Windows.Forms.DockStyle.Fill
        Me.Panel5.Location = New System.Drawing.Point(176, 0)
        Me.Panel5.Name = "Panel5"
        Me.Panel5.Size = New System.Drawing.Size(505, 520)
        Me.Panel5.TabIndex = 17
        '
        'InputFileCreator
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(681, 520)
        Me.ControlBox = True
        Me.Controls.Add(Me.Panel5)
        Me.Controls.Add(Me.Panel2)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.Name = "InputFileCreator"
        Me.Text = "CAREWare CMS File Manager"
        Me.Panel2.ResumeLayout(False)
        Me.Panel2.PerformLayout()
        CType(Me.PictureBox2, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.Panel1.ResumeLayout(False)
        Me.Panel1.PerformLayout()
        Me.Panel3.ResumeLayout(False)
        Me.Panel4.ResumeLayout(False)
        Me.Panel4.PerformLayout()
        Me.Panel5.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents Panel2 As Panel
    Friend WithEvents lnkCreateInput As LinkLabel
    Friend WithEvents Label4 As Label
    Friend WithEvents Panel1 As Panel
    Friend WithEvents lnkWriteToFile As LinkLabel
    Friend WithEvents Label3 As Label
    Friend WithEvents cmdFileLookup As Button
    Friend WithEvents lnkImportResponse As LinkLabel
    Friend WithEvents PictureBox1 As PictureBox
    Friend WithEvents ImageList1 As ImageList
    Friend WithEvents PictureBox2 As PictureBox
    Friend WithEvents Panel3 As Panel
    Friend WithEvents Panel4 As Panel
    Friend WithEvents cmdCreateFile As Button
    Friend WithEvents Listbox1 As ListBox
    Friend WithEvents lblFunction As Label
    Friend WithEvents lnkExit As LinkLabel
    Friend WithEvents lnkSettings As LinkLabel
    Friend WithEvents ImportResponseFile1 As ImportResponseFile
    Friend WithEvents lnkUploadFile As LinkLabel
    Friend WithEvents CreateInputFile1 As CreateInputFile
    Friend WithEvents txtCWFile As TextBox
    Friend WithEvents Label1 As Label
    Friend WithEvents Panel5 As Panel
End Class
