''' <summary>
''' Copies saved user settings into the form's text boxes, combo boxes and check box when it loads,
''' and writes them back to My.Settings when Button1 is clicked. The combo boxes are filled with
''' fixed lists before their saved selections are restored, and each saved value is a list position
''' rather than the option text.
''' </summary>
Public Class InputFileSettings

    ''' <summary>
    ''' Any combo box with nothing selected stores -1.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click


        My.Settings.GUID = txtGUID.Text
        My.Settings.RACFID = txtRacfid.Text
        My.Settings.PartDRxBIN = txtRxBin.Text
        My.Settings.PartDRxPCN = txtRxPCN.Text
        My.Settings.RxGroup = txtRxGroup.Text
        My.Settings.UNIQUEID = txtUniqueID.Text
        My.Settings.CoverageType = cmbCoverageType.SelectedIndex
        My.Settings.ExportType = cmbExportType.SelectedIndex
        My.Settings.InsuranceType = cmbInsuranceType.SelectedIndex
        My.Settings.TestData = ckTestData.Checked
        Close()
    End Sub

    Private Sub GroupBox1_Enter(sender As System.Object, e As System.EventArgs) Handles GroupBox1.Enter

    End Sub

    Private Sub InputFileSettings_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        Try
            txtGUID.Text = My.Settings.GUID
            txtRacfid.Text = My.Settings.RACFID
            txtRxBin.Text = My.Settings.PartDRxBIN
            txtRxPCN.Text = My.Settings.PartDRxPCN
            txtRxGroup.Text = My.Settings.RxGroup
            txtUniqueID.Text = My.Settings.UNIQUEID

            ' The lists must be filled before the SelectedIndex lines below, or assigning a saved
            ' index fails.
            setupCoverageType()
            setupInsuranceType()
            setupExportType()
            ' A saved index beyond the list, such as 2 for the two coverage items, throws and
            ' jumps to the Catch. The remaining selections and the check box are then left unset.
            cmbCoverageType.SelectedIndex = My.Settings.CoverageType
            cmbExportType.SelectedIndex = My.Settings.ExportType
            cmbInsuranceType.SelectedIndex = My.Settings.InsuranceType
            ckTestData.Checked = My.Settings.TestData
        Catch ex As Exception
            MessageBox.Show("An error occurred loading the settings form: " & ex.Message)
        End Try
    End Sub

    Private Sub setupCoverageType()
        ' The order of these items defines the saved index, so U is stored as 0 and V as 1.
        cmbCoverageType.Items.Add("U: Network (Electronic, Point-of-Sale Benefit)")
        cmbCoverageType.Items.Add("V: Non-Network (Other type of Benefit)")
    End Sub

    Private Sub setupInsuranceType()
        ' Reordering these items changes what each saved InsuranceType index selects.
        cmbInsuranceType.Items.Add("N: Non-qualified State Program")
        cmbInsuranceType.Items.Add("O: Other")
        cmbInsuranceType.Items.Add("P: PAP")
        cmbInsuranceType.Items.Add("Q: SPAP (Qualified - Send LIS Data)")
        cmbInsuranceType.Items.Add("R: Charity")
        cmbInsuranceType.Items.Add("S: ADAP")
    End Sub

    Private Sub setupExportType()
        ' A saved ExportType of 5 selects Ad Hoc.
        cmbExportType.Items.Add("D - Daily")
        cmbExportType.Items.Add("W - Weekly")
        cmbExportType.Items.Add("M - Monthly")
        cmbExportType.Items.Add("Q - Quarterly")
        cmbExportType.Items.Add("Y - Yearly")
        cmbExportType.Items.Add("A - Ad Hoc")
    End Sub

End Class
