<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ImportResponseFile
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

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.cmdImportFile = New System.Windows.Forms.Button()
        Me.txtCWFile = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.cmdResponseFile = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'cmdImportFile
        '
        Me.cmdImportFile.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.cmdImportFile.Location = New System.Drawing.Point(168, 128)
        Me.cmdImportFile.Name = "cmdImportFile"
        Me.cmdImportFile.Size = New System.Drawing.Size(152, 40)
        Me.cmdImportFile.TabIndex = 9
        Me.cmdImportFile.Text = "Import File"
        Me.cmdImportFile.UseVisualStyleBackColor = True
        '
        'txtCWFile
        '
        Me.txtCWFile.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.txtCWFile.Location = New System.Drawing.Point(28, 76)
        Me.txtCWFile.Name = "txtCWFile"
        Me.txtCWFile.Size = New System.Drawing.Size(412, 20)
        Me.txtCWFile.TabIndex = 7
        '
        'Label1
        '
        Me.Label1.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(30, 60)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(110, 13)
        Me.Label1.TabIndex = 6
        Me.Label1.Text = "Select Response File:"
        '
        'cmdResponseFile
        '
        Me.cmdResponseFile.Anchor = System.Windows.Forms.AnchorStyles.Top
        Me.cmdResponseFile.Location = New System.Drawing.Point(448, 76)
        Me.cmdResponseFile.Name = "cmdResponseFile"
        Me.cmdResponseFile.Size = New System.Drawing.Size(32, 19)
        Me.cmdResponseFile.TabIndex = 8
        Me.cmdResponseFile.Text = "..."
        Me.cmdResponseFile.UseVisualStyleBackColor = True
        '
        'ImportResponseFile
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.AliceBlue
        Me.Controls.Add(Me.cmdImportFile)
        Me.Controls.Add(Me.txtCWFile)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.cmdResponseFile)
        Me.Name = "ImportResponseFile"
        Me.Size = New System.Drawing.Size(502, 200)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents cmdImportFile As System.Windows.Forms.Button
    Friend WithEvents txtCWFile As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents cmdResponseFile As System.Windows.Forms.Button

End Class
