' A Windows form that connects to the CAREWare business tier, pulls client rows from a custom
' report, and writes them as a fixed-width ADAP document; it can also switch to a response-import
' panel and save its event log. connect opens a session in the shared sessionInfo field and
' enables the two function links. cmdCreateFile_Click then makes sure the custom report exists,
' streams it as CSV, fills one data row per client from the CSV and My.Settings, and saves the
' document to the path in txtCWFile. cmdFileLookup_Click fills that path from a chosen folder and
' generateInputFileName. Progress and errors go through WriteEvent into the list box, which
' saveLogToFile writes to disk.
Imports Cw6HttpClient
Imports Cw6HttpClient.CwApi
Imports System.Text
Imports ezjson
Imports Microsoft.VisualBasic.FileIO
Imports System.IO

Public Class InputFileCreator : Inherits ScreenGrabForm
    ''' <summary>
    ''' Set by connect only after Login returns without throwing, and by Button1_Click.
    ''' lnkExit_LinkClicked uses it to decide whether to log out.
    ''' </summary>
    Dim connected As Boolean = False
    Private mSessionToken As String = ""
    Private remotingConfigured As Boolean = False
    Private mDomainPK As String = ""
    Public ReadOnly Property sessionToken() As String

        Get
            Return mSessionToken

        End Get

    End Property
    Public ReadOnly Property DomainPK() As String
        Get
            Return mDomainPK
        End Get
    End Property


    ''' <summary>
    ''' Shows LoginForm1 without waiting for it, so the flag and the two status pictures change
    ''' before anything is entered there. A first click marks the form connected; later clicks only
    ''' swap the pictures back.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As System.Object, _
    ByVal e As System.EventArgs)
        Dim frm As New LoginForm1
        frm.Show()
        If Not connected Then
            connected = True
            PictureBox1.Visible = True
            PictureBox2.Visible = False
            WriteEvent("Connected to CAREWare business tier")
        Else
            PictureBox1.Visible = False
            PictureBox2.Visible = True
        End If
    End Sub
    Public Sub WriteEvent(ByVal text As String)
        ' Each entry is prefixed with a month/day/year, 24-hour time stamp that ends in a colon.
        ' Refresh repaints the list right away, because the callers do long work on the UI thread
        ' and the list would otherwise not update until they finish.
        Listbox1.Items.Add(System.DateTime.Now.ToString("MM'/'dd'/'yyyy' 'HH':'mm':'ss':'") & " " & text)
        Listbox1.Refresh()
    End Sub
    ''' <summary>
    ''' Needs a session from connect, because every CwApi call here passes the shared sessionInfo.
    ''' Any exception, including one from a single bad row, ends the whole run in the Catch. No file
    ''' is written in that case, because SaveToFile is the last step.
    ''' </summary>
    Private Sub cmdCreateFile_Click(sender As Object, e As EventArgs) Handles cmdCreateFile.Click
        Try
            WriteEvent("Getting clients from CAREWare database ...")
            makeInputFileReportIfNecessary()
            ' This must be the same key that makeInputFileReportIfNecessary uses to create the
            ' report, or the stream would request a report that was never built.
            Const CMS_Input_report As String = "5AAC158B-59B3-41EA-914E-9BB9EAB9AF4A"
            Dim fs As CwFileStream = CwApi.CustReport.GetReportCsvStream(sessionInfo, CMS_Input_report, Nothing, Nothing, "", False, False)
            WriteEvent("Clients successfully retrieved ...")
            Dim fwrfile As New ADAPFixedWidthDocument
            ' The header, footer and each data row are all constructed with the same argument,
            ' 248. The header and footer get the same date, ADAP ID and contractor number, and
            ' differ only in their H0/T0 indicators.
            fwrfile.HeaderRow = New ADAPFixedWidthHeaderRow(248)
            fwrfile.HeaderRow.FileDate = Date.Today
            fwrfile.HeaderRow.ADAPID = "SD035"
            fwrfile.HeaderRow.ContractorNumber = "S0000"
            fwrfile.HeaderRow.HeaderIndicator = "H0"

            fwrfile.FooterRow = New ADAPFixedWidthFooterRow(248)
            fwrfile.FooterRow.FileDate = Date.Today
            fwrfile.FooterRow.ADAPID = "SD035"
            fwrfile.FooterRow.ContractorNumber = "S0000"
            fwrfile.FooterRow.TrailerIndicator = "T0"

            ' Open file
            WriteEvent("Creating file ...")
            ' TextFieldParser splits each CSV line on commas. Columns are then read by position,
            ' so their order must follow the order in which makeInputFileReportIfNecessary adds
            ' the select fields.
            Using csvReader As TextFieldParser = New TextFieldParser(fs)
                csvReader.Delimiters = New String() {","}
                ' Read the header row and ignore it
                csvReader.ReadFields()
                ' Loop through remaining data rows
                Dim currentRow As String()
                While Not csvReader.EndOfData
                    ' Read fields from current row
                    currentRow = csvReader.ReadFields()

                    ' Access field data by column index
                    '' mdname lName fName DOB Gender EffectDate TermDatePID
                    Dim ssn As String = currentRow(0)
                    Dim lname As String = currentRow(1)
                    Dim fname As String = currentRow(2)
                    Dim dob As String = currentRow(3)
                    Dim gender As String = currentRow(4)
                    Dim eDate As String = currentRow(5)
                    Dim tDate As String = currentRow(6)
                    Dim DocCtlNum As String = currentRow(7)
                    Dim SubscriberRecord As New ADAPFixedWidthDataRow(248)
                    Dim out As Integer
                    If ssn IsNot DBNull.Value Then
                        ' Dashes are removed before the numeric check. For example, "123-45-6789"
                        ' becomes "123456789", which fits in an Integer and is stored. A value
                        ' that still fails to parse is logged, and SSN is left unset.
                        If Integer.TryParse(ssn.Replace("-", ""), out) Then
                            SubscriberRecord.SSN = ssn.Replace("-", "")
                        Else
                            WriteEvent("Malformed SSN found. Value was :" & ssn)
                        End If
                    End If
                    If lname IsNot DBNull.Value Then
                        ' Only the first six characters are kept. For example, "Johnson" is stored
                        ' as "Johnso".
                        If lname.Length > 6 Then
                            SubscriberRecord.Surname = lname.Substring(0, 6)
                        Else
                            SubscriberRecord.Surname = lname
                        End If
                    End If
                    ' An empty first name leaves the initial unset.
                    If fname <> "" Then SubscriberRecord.FirstInitial = fname.Substring(0, 1)
                    ' The date text from the report is passed through unchanged, with no parsing
                    ' or reformatting here.
                    If dob IsNot DBNull.Value AndAlso dob <> "" Then
                        SubscriberRecord.DOB = dob
                    End If
                    ' "Male" maps to 1 and "Female" maps to 2. Any other value, including empty,
                    ' maps to 0, so SexCode is always set.
                    Dim genderIndex As Integer = 0
                    If gender = "Male" Then
                        genderIndex = 1
                    ElseIf gender = "Female" Then
                        genderIndex = 2
                    End If
                    SubscriberRecord.SexCode = genderIndex.ToString()
                    If eDate IsNot DBNull.Value AndAlso eDate <> "" Then
                        SubscriberRecord.EffectiveDate = eDate
                    End If
                    If tDate IsNot DBNull.Value AndAlso tDate <> "" Then
                        SubscriberRecord.TerminationDate = tDate
                    End If
                    ' RXID_Policy gets the same dash-stripped digits as SSN, under the same parse
                    ' check.
                    If ssn IsNot DBNull.Value AndAlso Integer.TryParse(ssn.Replace("-", ""), out) Then
                        SubscriberRecord.RXID_Policy = ssn.Replace("-", "")
                    Else
                        If ssn Is DBNull.Value Then
                            WriteEvent("Unable to set the RxID dbnull")
                        Else
                            If Not Integer.TryParse(ssn, out) Then
                                WriteEvent("Unable to set the RxID could not parse: " & ssn)
                            End If
                        End If
                    End If
                    ' End Fallback
                    SubscriberRecord.DocumentControlNumber = DocCtlNum.Replace("-", "").Substring(0, 15)
                    ' These three values are copied from settings to every row without change.
                    SubscriberRecord.RXGroup = My.Settings.RxGroup
                    SubscriberRecord.PartD_RxBIN = My.Settings.PartDRxBIN
                    SubscriberRecord.PartD_RxPCN = My.Settings.PartDRxPCN
                    ' Only setting values 0 and 1 are mapped, to U and V. Any other value leaves
                    ' CoverageType unset on the row.
                    If My.Settings.CoverageType = 0 Then
                        SubscriberRecord.CoverageType = "U"
                    ElseIf My.Settings.CoverageType = 1 Then
                        SubscriberRecord.CoverageType = "V"
                    End If

                    ' Values 0 through 5 map in order to N, O, P, Q, R and S. Any other value
                    ' leaves InsuranceType unset.
                    If My.Settings.InsuranceType = 0 Then
                        SubscriberRecord.InsuranceType = "N"
                    ElseIf My.Settings.InsuranceType = 1 Then
                        SubscriberRecord.InsuranceType = "O"
                    ElseIf My.Settings.InsuranceType = 2 Then
                        SubscriberRecord.InsuranceType = "P"
                    ElseIf My.Settings.InsuranceType = 3 Then
                        SubscriberRecord.InsuranceType = "Q"
                    ElseIf My.Settings.InsuranceType = 4 Then
                        SubscriberRecord.InsuranceType = "R"
                    ElseIf My.Settings.InsuranceType = 5 Then
                        SubscriberRecord.InsuranceType = "S"
                    End If
                    Dim rand As New Random(1899)
                    Dim randVal As Double = rand.NextDouble() * rand.NextDouble()
                    SubscriberRecord.CurrentDispositionDate = Date.Today.AddDays(randVal * -100)
                    SubscriberRecord.RxCurrentDispositionCode = System.Guid.NewGuid().ToString().Substring(0, 2)

                    randVal = rand.NextDouble()
                    SubscriberRecord.PartDEligibilityStartDate = Date.Today.AddDays(randVal * -100)

                    randVal = rand.NextDouble()
                    SubscriberRecord.PartDEligibilityStopDate = Date.Today.AddDays(randVal * -100)
                    randVal = rand.NextDouble()
                    SubscriberRecord.MedicareBeneficiaryDateOfDeath = Date.Today.AddDays(randVal * -100)

                    fwrfile.addContentRow(SubscriberRecord)
                End While
            End Using
            ' The count is taken from contentRows after the loop, so it covers only the data rows:
            ' the skipped CSV header and the H0/T0 rows are not counted.
            fwrfile.FooterRow.RecordCount = fwrfile.contentRows.Count
            WriteEvent("Writing data to file..." & fwrfile.FooterRow.RecordCount & " records.")
            fwrfile.SaveToFile(txtCWFile.Text)
            WriteEvent("File successfully created.")
        Catch ex As Exception
            WriteEvent("An error occurred retrieving the input file data: " & ex.Message & "^" & ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Joins dot-separated parts. For example, with GUID "ab12", an empty RACFID, ExportType 1,
    ''' UNIQUEID "x9" and TestData True, the result is "AB12.NONE.SPAP.W.X9.FUTURE.T". Only TestData
    ''' decides the final T or P.
    ''' </summary>
    Private Function generateInputFileName() As String
        Dim retVal As New StringBuilder
        retVal.Append(My.Settings.GUID.ToUpper)
        retVal.Append(".")
        Dim defaultRacfid = "NONE"
        If Not My.Settings.RACFID = "" Then
            defaultRacfid = My.Settings.RACFID.ToUpper
        End If
        retVal.Append(defaultRacfid)
        retVal.Append(".")
        retVal.Append("SPAP") ' ADAP not allowed by filetransfer security settings
        retVal.Append(".")
        retVal.Append(exportTypeCode())
        retVal.Append(".")
        retVal.Append(My.Settings.UNIQUEID.ToUpper)
        retVal.Append(".FUTURE.")

        Dim prodOrTest As String = "T"
        'My.Settings.ProductionData is not longer used .. instead they have the seperate option to chose which file to send to
        'and I want to keep back compatibility with test data until we establish how tightly this control is connected going forward.
        If My.Settings.TestData = False Then
            prodOrTest = "P"
        End If
        retVal.Append(prodOrTest)
        Return retVal.ToString()
    End Function
    ''' <summary>
    ''' Maps the ExportType setting from 0 to 5 onto D, W, M, Q, Y and A. Any other value returns an
    ''' empty string, which leaves two adjacent dots in the generated name.
    ''' </summary>
    Private Function exportTypeCode() As String
        If My.Settings.ExportType = 0 Then
            Return "D" ' Daily feed
        ElseIf My.Settings.ExportType = 1 Then
            Return "W" ' Weekly
        ElseIf My.Settings.ExportType = 2 Then
            Return "M" ' Monthly
        ElseIf My.Settings.ExportType = 3 Then
            Return "Q" ' Quarterly
        ElseIf My.Settings.ExportType = 4 Then
            Return "Y" ' Yearly
        ElseIf My.Settings.ExportType = 5 Then
            Return "A" 'ADHOC
     End If
        Return ""
    End Function


    Private Sub lnkSettings_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lnkSettings.LinkClicked
        Dim frm As New InputFileSettings
        frm.Show()
    End Sub


    ''' <summary>
    ''' Hides both user-control panels so the form's own create-file controls show, and enables the
    ''' settings link, which only applies to creating a file.
    ''' </summary>
    Private Sub lnkCreateInput_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lnkCreateInput.LinkClicked
        Me.CreateInputFile1.Visible = False
        Me.ImportResponseFile1.Visible = False
        Me.lblFunction.Text = "Create CMS Input File"
        Me.lnkSettings.Visible = True
    End Sub

    Private Sub lnkExit_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lnkExit.LinkClicked
        ' Logout runs only when the connected flag is set. In either case the application then
        ' exits.
        If connected Then
            CwApi.Session.Logout(sessionInfo)
        End If

        Application.Exit()
    End Sub

    ''' <summary>
    ''' Passes this form to the import panel as fileCreator, so that panel can reach this form's
    ''' public members such as WriteEvent and DomainPK.
    ''' </summary>
    Private Sub lnkImportResponse_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lnkImportResponse.LinkClicked
        Me.ImportResponseFile1.Visible = True
        Me.ImportResponseFile1.fileCreator = Me
        Me.CreateInputFile1.Visible = False
        Me.lblFunction.Text = "Import CMS Response File"
        Me.lnkSettings.Visible = False
    End Sub

    ''' <summary>
    ''' Restores the last server, port and TLS choice into the connection panel. Both function links
    ''' stay disabled until connect succeeds. The import button state is evaluated only here,
    ''' against the text its box holds at load.
    ''' </summary>
    Private Sub InputFileCreator_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Me.CreateInputFile1.txtServerAddress.Text = My.Settings.ServerAddress
        Me.CreateInputFile1.txtPort.Text = My.Settings.Port.ToString
        Me.CreateInputFile1.ckUseTLS.Checked = My.Settings.TLS
        Me.CreateInputFile1.fileCreator = Me
        Me.lnkCreateInput.Enabled = False
        Me.lnkImportResponse.Enabled = False
        enableDisableCreateFile()
        enableDisableImportFile()
    End Sub
    ''' <summary>
    ''' The session and login use whatever is in the connection panel's text boxes at the time of
    ''' the call. Settings are updated only when Login returns without throwing, so a failed attempt
    ''' keeps the previous values.
    ''' </summary>
    Public Sub connect()
        Try

            sessionInfo = New CwApiSession(CreateInputFile1.ckUseTLS.Checked, CreateInputFile1.txtServerAddress.Text, CreateInputFile1.txtPort.Text, "careware")
            CwApi.Session.Login(sessionInfo, CreateInputFile1.txtUserName.Text, CreateInputFile1.txtPassword.Text, CreateInputFile1.txt2Factor.Text, "MELLEZA - ADAP")
            My.Settings.ServerAddress = CreateInputFile1.txtServerAddress.Text
            ' The port text is converted by jHelperMethods.nzInt, with 8080 as its second
            ' argument.
            My.Settings.Port = jHelperMethods.nzInt(CreateInputFile1.txtPort.Text, 8080)
            My.Settings.TLS = CreateInputFile1.ckUseTLS.Checked

            connected = True
            PictureBox1.Visible = True
            PictureBox2.Visible = False
            WriteEvent("Connected to CAREWare business tier")
            Me.lnkCreateInput.Enabled = True
            Me.lnkImportResponse.Enabled = True
        Catch ex As Exception
            WriteEvent("An error occurred during connection: " & ex.Message & "^" & ex.StackTrace)
        End Try


    End Sub
    Private Function username() As String
        Return CreateInputFile1.txtUserName.Text
    End Function
    Private Function password() As String
        Return CreateInputFile1.txtPassword.Text
    End Function
    Friend Const CMSTabPK As String = "054661D9-ADFB-4A84-9BA3-3480E80D6582"

    ''' <summary>
    ''' Shared, so it is one value for all instances of this form. It stays Nothing until connect
    ''' runs, and every report and logout call reads it.
    ''' </summary>
    Friend Shared sessionInfo As CwApiSession

    Private Sub txtCWFile_TextChanged(sender As Object, e As EventArgs) Handles txtCWFile.TextChanged
        enableDisableCreateFile()
    End Sub
    ''' <summary>
    ''' Keeps the create button disabled while no output path is set, so SaveToFile always receives
    ''' a non-empty path.
    ''' </summary>
    Private Sub enableDisableCreateFile()
        If Me.txtCWFile.Text <> "" Then
            Me.cmdCreateFile.Enabled = True
        Else
            Me.cmdCreateFile.Enabled = False
        End If


    End Sub
    Private Sub enableDisableImportFile()
        If Me.ImportResponseFile1.txtCWFile.Text <> "" Then
            Me.ImportResponseFile1.cmdImportFile.Enabled = True
        Else
            Me.ImportResponseFile1.cmdImportFile.Enabled = False
        End If
    End Sub
    Private Sub cmdFileLookup_Click(sender As Object, e As EventArgs) Handles cmdFileLookup.Click
        Dim fs As New FolderBrowserDialog
        If fs.ShowDialog() = Windows.Forms.DialogResult.OK Then
            ' The name is built from the settings at the moment the folder is picked. Changing
            ' settings afterwards does not update it. The log goes beside it as name.log.
            txtCWFile.Text = Path.Combine(fs.SelectedPath, generateInputFileName())
            ' The log written here is a snapshot of the list at the moment the folder is picked.
            ' Events logged during the later file creation are not added to it unless the log is
            ' saved again.
            Me.saveLogToFile(Path.Combine(fs.SelectedPath, generateInputFileName() & ".log"))
        End If
    End Sub

    ''' <summary>
    ''' The existence check matches the report by its name, but creation uses the fixed key read in
    ''' cmdCreateFile_Click. An existing report with that name is left as it is, so changes to the
    ''' fields or criterion below only affect servers that do not have it yet.
    ''' </summary>
    Private Sub makeInputFileReportIfNecessary()
        Dim CMS_Input_report As String = "5AAC158B-59B3-41EA-914E-9BB9EAB9AF4A"
        If Not CwApi.CustReport.customReportExists(sessionInfo, "CMS Input File Report") Then
            CwApi.CustReport.addReport(sessionInfo, CMS_Input_report, "CMS Input File Report", "01", "Used by the CMS import. Do not modify.")
            ' These eight fields set the CSV column order that cmdCreateFile_Click reads by index,
            ' from column 0 to column 7. Reordering them shifts every mapped value.
            CwApi.CustReport.addReportSelectField(sessionInfo, CMS_Input_report, "middleName") ' MI
            CwApi.CustReport.addReportSelectField(sessionInfo, CMS_Input_report, "lastName") ' LNAME
            CwApi.CustReport.addReportSelectField(sessionInfo, CMS_Input_report, "firstName") 'FNAME
            CwApi.CustReport.addReportSelectField(sessionInfo, CMS_Input_report, "clientDOB") 'BDATE
            CwApi.CustReport.addReportSelectField(sessionInfo, CMS_Input_report, "Gender") 'SEX
            CwApi.CustReport.addReportSelectField(sessionInfo, CMS_Input_report, "APA_Enrl_Date")
            CwApi.CustReport.addReportSelectField(sessionInfo, CMS_Input_report, "APA_Date_Closed")
            CwApi.CustReport.addReportSelectField(sessionInfo, CMS_Input_report, "PK")  ' The Doc Ctl #  -- To be mapped somewhere

            ' Row 0 of the ADAP_Last_Enrl_Status subfilter gets a Months date option with minimum
            ' 12 and maximum 0, and an equals value of "0" labelled "No". The filter is then
            ' attached to the report as a criterion.
            Dim critval As Dictionary(Of String, ezjson.JSONValue) = CwApi.CustReport.EmptySubfilter(sessionInfo, "ADAP_Last_Enrl_Status", True)
            CwApi.Doc.SetRowValForColumn(critval, New JSONValue("Months"), "crt_dateOption0", 0)
            CwApi.Doc.SetRowValForColumn(critval, New JSONValue("Months"), "crt_dateOption_label0", 0)
            CwApi.Doc.SetRowValForColumn(critval, New JSONValue(12.0), "crt_min0", 0)
            CwApi.Doc.SetRowValForColumn(critval, New JSONValue(0.0), "crt_max0", 0)
            CwApi.Doc.SetRowValForColumn(critval, New JSONValue("0"), "crt_equals1", 0)
            CwApi.Doc.SetRowValForColumn(critval, New JSONValue("No"), "crt_equals_label1", 0)
            CwApi.CustReport.addReportCriterion(sessionInfo, CMS_Input_report, "ADAP_Last_Enrl_Status", critval, "01", "", "", False, False)
        End If
    End Sub

    ''' <summary>
    ''' Failures from the dialog or the write are logged to the list itself instead of being shown
    ''' in a message box.
    ''' </summary>
    Private Sub lnkWriteToFile_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lnkWriteToFile.LinkClicked
        Try

            Dim fs As New SaveFileDialog
            If fs.ShowDialog() = Windows.Forms.DialogResult.OK Then
                saveLogToFile(fs.FileName)

            End If
        Catch ex As Exception
            WriteEvent("An error occurred trying to create the log file: " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' FileMode.Create overwrites any existing file at the path. Each list entry is written on its
    ''' own CRLF-terminated line, in display order.
    ''' </summary>
    Private Sub saveLogToFile(filePath As String)
        Dim sb As New StringBuilder
        For Each item In Listbox1.Items
            sb.Append(item.ToString() & vbCrLf)
        Next
        Dim fs As New FileStream(filePath, FileMode.Create)
        Dim myWriter As New StreamWriter(fs)
        myWriter.Write(sb.ToString())
        fs.Flush()
        myWriter.Flush()
        myWriter.Close()
        fs.Close()
    End Sub

    ''' <summary>
    ''' The uploader dialog is modal, and any exception from opening it is shown in a message box
    ''' rather than written to the event log.
    ''' </summary>
    Private Sub lnkUploadFile_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lnkUploadFile.LinkClicked
        Try
            Dim frm As New ftpUploader
            frm.ShowDialog()
        Catch ex As Exception
            MessageBox.Show("An error occurred attempting to upload a file: " & ex.Message)
        End Try

    End Sub


    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

        ' Set sizing controls back
        ' overrides the screengrab form properties

        Me.FormBorderStyle = Windows.Forms.FormBorderStyle.Sizable
        ' These lines run after InitializeComponent and re-enable resizing and the window buttons
        ' on top of what ScreenGrabForm sets.
        Me.MaximizeBox = True
        Me.MinimizeBox = True
        Me.ControlBox = True
    End Sub

    Private Sub CreateInputFile1_Load(sender As Object, e As EventArgs) Handles CreateInputFile1.Load

    End Sub
End Class
