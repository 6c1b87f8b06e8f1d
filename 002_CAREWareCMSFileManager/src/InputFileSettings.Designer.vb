<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class InputFileSettings
    Inherits CAREWare_CMS_File_Manager.ScreenGrabForm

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
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.cmbExportType = New System.Windows.Forms.ComboBox()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.ckTestData = New System.Windows.Forms.CheckBox()
        Me.txtUniqueID = New System.Windows.Forms.TextBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.txtRacfid = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.txtGUID = New System.Windows.Forms.TextBox()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.cmbCoverageType = New System.Windows.Forms.ComboBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.txtRxBin = New System.Windows.Forms.TextBox()
        Me.txtRxPCN = New System.Windows.Forms.TextBox()
        Me.txtRxGroup = New System.Windows.Forms.TextBox()
        Me.cmbInsuranceType = New System.Windows.Forms.ComboBox()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.SuspendLayout()
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.cmbExportType)
        Me.GroupBox1.Controls.Add(Me.Label9)
        Me.GroupBox1.Controls.Add(Me.ckTestData)
        Me.GroupBox1.Controls.Add(Me.txtUniqueID)
        Me.GroupBox1.Controls.Add(Me.Label5)
        Me.GroupBox1.Controls.Add(Me.txtRacfid)
        Me.GroupBox1.Controls.Add(Me.Label3)
        Me.GroupBox1.Controls.Add(Me.txtGUID)
        Me.GroupBox1.Controls.Add(Me.Label2)
        Me.GroupBox1.Location = New System.Drawing.Point(244, 8)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(208, 152)
        Me.GroupBox1.TabIndex = 1
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "File Settings"
        '
        'cmbExportType
        '
        Me.cmbExportType.FormattingEnabled = True
        Me.cmbExportType.Location = New System.Drawing.Point(76, 92)
        Me.cmbExportType.Name = "cmbExportType"
        Me.cmbExportType.Size = New System.Drawing.Size(116, 21)
        Me.cmbExportType.TabIndex = 3
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Location = New System.Drawing.Point(8, 96)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(67, 13)
        Me.Label9.TabIndex = 26
        Me.Label9.Text = "Export Type:"
        '
        'ckTestData
        '
        Me.ckTestData.AutoSize = True
        Me.ckTestData.CheckAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.ckTestData.Checked = True
        Me.ckTestData.CheckState = System.Windows.Forms.CheckState.Checked
        Me.ckTestData.Location = New System.Drawing.Point(116, 124)
        Me.ckTestData.Name = "ckTestData"
        Me.ckTestData.Size = New System.Drawing.Size(73, 17)
        Me.ckTestData.TabIndex = 4
        Me.ckTestData.Text = "Test Data"
        Me.ckTestData.UseVisualStyleBackColor = True
        '
        'txtUniqueID
        '
        Me.txtUniqueID.Location = New System.Drawing.Point(76, 68)
        Me.txtUniqueID.MaxLength = 5
        Me.txtUniqueID.Name = "txtUniqueID"
        Me.txtUniqueID.Size = New System.Drawing.Size(116, 20)
        Me.txtUniqueID.TabIndex = 2
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(12, 72)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(63, 13)
        Me.Label5.TabIndex = 16
        Me.Label5.Text = "UNIQUEID:"
        '
        'txtRacfid
        '
        Me.txtRacfid.Location = New System.Drawing.Point(76, 44)
        Me.txtRacfid.MaxLength = 4
        Me.txtRacfid.Name = "txtRacfid"
        Me.txtRacfid.Size = New System.Drawing.Size(116, 20)
        Me.txtRacfid.TabIndex = 1
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(24, 48)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(49, 13)
        Me.Label3.TabIndex = 12
        Me.Label3.Text = "RACFID:"
        '
        'txtGUID
        '
        Me.txtGUID.Location = New System.Drawing.Point(76, 20)
        Me.txtGUID.MaxLength = 7
        Me.txtGUID.Name = "txtGUID"
        Me.txtGUID.Size = New System.Drawing.Size(116, 20)
        Me.txtGUID.TabIndex = 0
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(36, 24)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(37, 13)
        Me.Label2.TabIndex = 10
        Me.Label2.Text = "GUID:"
        '
        'cmbCoverageType
        '
        Me.cmbCoverageType.FormattingEnabled = True
        Me.cmbCoverageType.Location = New System.Drawing.Point(96, 92)
        Me.cmbCoverageType.Name = "cmbCoverageType"
        Me.cmbCoverageType.Size = New System.Drawing.Size(116, 21)
        Me.cmbCoverageType.TabIndex = 3
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(12, 96)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(83, 13)
        Me.Label4.TabIndex = 14
        Me.Label4.Text = "Coverage Type:"
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(376, 164)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(75, 27)
        Me.Button1.TabIndex = 2
        Me.Button1.Text = "Close"
        Me.Button1.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(40, 24)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(55, 13)
        Me.Label1.TabIndex = 20
        Me.Label1.Text = "Rx Group:"
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(16, 48)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(78, 13)
        Me.Label6.TabIndex = 21
        Me.Label6.Text = "Part D RxPCN:"
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(20, 72)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(74, 13)
        Me.Label7.TabIndex = 22
        Me.Label7.Text = "Part D RxBIN:"
        '
        'txtRxBin
        '
        Me.txtRxBin.Location = New System.Drawing.Point(96, 68)
        Me.txtRxBin.MaxLength = 6
        Me.txtRxBin.Name = "txtRxBin"
        Me.txtRxBin.Size = New System.Drawing.Size(116, 20)
        Me.txtRxBin.TabIndex = 2
        Me.txtRxBin.Text = " "
        '
        'txtRxPCN
        '
        Me.txtRxPCN.Location = New System.Drawing.Point(96, 44)
        Me.txtRxPCN.MaxLength = 10
        Me.txtRxPCN.Name = "txtRxPCN"
        Me.txtRxPCN.Size = New System.Drawing.Size(116, 20)
        Me.txtRxPCN.TabIndex = 1
        Me.txtRxPCN.Text = " "
        '
        'txtRxGroup
        '
        Me.txtRxGroup.Location = New System.Drawing.Point(96, 20)
        Me.txtRxGroup.MaxLength = 15
        Me.txtRxGroup.Name = "txtRxGroup"
        Me.txtRxGroup.Size = New System.Drawing.Size(116, 20)
        Me.txtRxGroup.TabIndex = 0
        Me.txtRxGroup.Text = " "
        '
        'cmbInsuranceType
        '
        Me.cmbInsuranceType.FormattingEnabled = True
        Me.cmbInsuranceType.Location = New System.Drawing.Point(96, 120)
        Me.cmbInsuranceType.Name = "cmbInsuranceType"
        Me.cmbInsuranceType.Size = New System.Drawing.Size(116, 21)
        Me.cmbInsuranceType.TabIndex = 4
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Location = New System.Drawing.Point(12, 124)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(84, 13)
        Me.Label8.TabIndex = 26
        Me.Label8.Text = "Insurance Type:"
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.txtRxBin)
        Me.GroupBox2.Controls.Add(Me.cmbInsuranceType)
        Me.GroupBox2.Controls.Add(Me.Label6)
        Me.GroupBox2.Controls.Add(Me.Label1)
        Me.GroupBox2.Controls.Add(Me.Label8)
        Me.GroupBox2.Controls.Add(Me.Label7)
        Me.GroupBox2.Controls.Add(Me.cmbCoverageType)
        Me.GroupBox2.Controls.Add(Me.Label4)
        Me.GroupBox2.Controls.Add(Me.txtRxGroup)
        Me.GroupBox2.Controls.Add(Me.txtRxPCN)
        Me.GroupBox2.Location = New System.Drawing.Point(8, 8)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(232, 152)
        Me.GroupBox2.TabIndex = 0
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Client Settings"
        '
        'InputFileSettings
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.AliceBlue
        Me.ClientSize = New System.Drawing.Size(464, 194)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.GroupBox1)
        Me.Name = "InputFileSettings"
        Me.Text = "CMS File Settings"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents ckTestData As System.Windows.Forms.CheckBox
    Friend WithEvents txtUniqueID As System.Windows.Forms.TextBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents cmbCoverageType As System.Windows.Forms.ComboBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents txtRacfid As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents txtGUID As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents txtRxBin As System.Windows.Forms.TextBox
    Friend WithEvents txtRxPCN As System.Windows.Forms.TextBox
    Friend WithEvents txtRxGroup As System.Windows.Forms.TextBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents cmbInsuranceType As System.Windows.Forms.ComboBox
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents cmbExportType As System.Windows.Forms.ComboBox
    Friend WithEvents Label9 As System.Windows.Forms.Label
End Class
