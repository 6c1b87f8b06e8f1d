Imports Cw6HttpClient

Public Class ImportResponseFile
    Private mInputFileCreator As InputFileCreator
    Private mValues As Generic.Dictionary(Of String, ezjson.JSONValue)
    Private mClients As New Generic.Dictionary(Of String, String)
    Private code01Count As Integer = 0
    Private codeSPCount As Integer = 0
    Private code51Count As Integer = 0

    Public Property fileCreator As InputFileCreator
        Get
            Return mInputFileCreator
        End Get
        Set(value As InputFileCreator)
            mInputFileCreator = value
        End Set
    End Property

    Private Sub txtCWFile_TextChanged(sender As Object, e As EventArgs) Handles txtCWFile.TextChanged
        Me.enableDisableImportFile()
    End Sub

    Private Sub enableDisableImportFile()
        ' An empty path keeps Import disabled.
        Me.cmdImportFile.Enabled = txtCWFile.Text <> ""
    End Sub

    Private Sub cmdImportFile_Click(sender As Object, e As EventArgs) Handles cmdImportFile.Click
        Dim debugIndicator As Integer = 0

        code01Count = 0 : codeSPCount = 0 : code51Count = 0
        Try
            Dim responseFile As New ADAPFixedWidthDocument
            responseFile.LoadFromFile(txtCWFile.Text)
            debugIndicator = 1
            ' The client list must be loaded before the loop because findClientPK reads mClients.
            ' If loading fails, the error is only logged and every row is reported as unmatched.
            loadClientList()
            debugIndicator = 2

            fileCreator.WriteEvent("Processing Response File...")

            For Each row As ADAPFixedWidthDataRow In responseFile.contentRows

                Dim clientPK As String = Me.findClientPK(row.DocumentControlNumber)
                ' findClientPK returns an empty string when no client matches, so those rows are
                ' only logged and nothing is saved for them.
                If clientPK = "" Then
                    logUnmatchedClient(row)
                Else

                    ' Each matched row gets a fresh empty subform and is added as a new record, so
                    ' importing the same file twice adds duplicate records.
                    Dim newSubformDoc = Cw6HttpClient.CwApi.CustomFields.getEmptyCustomSubform(InputFileCreator.sessionInfo, "054661D9-ADFB-4A84-9BA3-3480E80D6582")
                    setSubformValues(newSubformDoc, row)
                    Cw6HttpClient.CwApi.CustomFields.addCustomSubformRecord(InputFileCreator.sessionInfo, clientPK, newSubformDoc)
                End If
            Next


            fileCreator.WriteEvent("Code 01 Count: " & code01Count)
            fileCreator.WriteEvent("Code SP Count: " & codeSPCount)
            fileCreator.WriteEvent("Code 51 Count: " & code51Count)
            fileCreator.WriteEvent("Response File Processing Complete...")
        Catch ex As Exception
            ' debugIndicator shows how far the import got: 0 means the file failed to load, 1
            ' means it failed while loading clients.
            MessageBox.Show("An error occurred attempting to import the file: " & debugIndicator & ex.Message & ex.StackTrace)
        End Try
    End Sub

    Private Sub logUnmatchedClient(row As ADAPFixedWidthDataRow)
        fileCreator.WriteEvent("Unmatched client record found document control number: " & row.DocumentControlNumber & " SSN: " & row.SSN & "||" & row.Surname & "||" & row.FirstInitial & "||" & row.DOB & "||" & row.SexCode)
    End Sub

    Private Sub assignClientPKs(ByRef contentRows As Generic.List(Of ADAPFixedWidthDataRow))
        'for each row match it up to a client pk
        'assign partial pk

        If contentRows.Count > mClients.Values.Count Then
            contentRows.RemoveRange(mClients.Values.Count, contentRows.Count - mClients.Values.Count)
        End If

        Dim row As Integer = 0
        For Each pk In mClients.Values
            contentRows(row).DocumentControlNumber = pk.Replace("-", "").Substring(0, 15)
            row += 1
        Next
    End Sub

    Public Sub setSubformValues(subformDoc As Generic.Dictionary(Of String, ezjson.JSONValue), row As ADAPFixedWidthDataRow)
        'Row header: 6AB12D3A-B595-4D95-A50F-408825A9815B
        'Column header: Eligibility Start Date
        'Row header: F3BE87FF-003E-4F6D-A002-1E5B7C75010B
        'Column header: Eligibility End Date
        Cw6HttpClient.CwApi.Doc.SetRowValForColumn(subformDoc, New ezjson.JSONValue(jHelperMethods.shortDateString(row.PartDEligibilityStartDate)), "Eligibility Start Date", 0)
        Cw6HttpClient.CwApi.Doc.SetRowValForColumn(subformDoc, New ezjson.JSONValue(jHelperMethods.shortDateString(row.PartDEligibilityStopDate)), "Eligibility End Date", 0)
        ' This records the import date, not any date taken from the file.
        Cw6HttpClient.CwApi.Doc.SetRowValForColumn(subformDoc, New ezjson.JSONValue(jHelperMethods.shortDateString(Today)), "cst_sb_date", 0) ' CMS subform submission date column. aka date file uploaded
        'Row header: 3F73CFB7-20C6-4CE1-B702-56D91B946361
        'Column header: Enrollment Date
        Cw6HttpClient.CwApi.Doc.SetRowValForColumn(subformDoc, New ezjson.JSONValue(jHelperMethods.shortDateString(row.CurrentPartDEnrollmentDate)), "Enrollment Date", 0)
        'Row header: 15AE8DDB-0B28-414E-A450-C60B7FEBE800
        'Column header: Disposition Error Codes
        Cw6HttpClient.CwApi.Doc.SetRowValForColumn(subformDoc, New ezjson.JSONValue(""), "Disposition Error Codes", 0)
        'Row header: 251F878B-F8E7-4946-BCEB-F109D162BBA2
        'Column header: Termination Date
        Cw6HttpClient.CwApi.Doc.SetRowValForColumn(subformDoc, New ezjson.JSONValue(jHelperMethods.shortDateString(row.CurrentPartDTerminationDate)), "Termination Date", 0)
        'Row header: B4253675-BF03-4574-BEFC-8B420DCB05E0
        'Column header: Contractor
        Cw6HttpClient.CwApi.Doc.SetRowValForColumn(subformDoc, New ezjson.JSONValue(getContractorValue(row.CurrentMedicarePartDContractorNumber)), "Contractor", 0)
        'Row header: FAE4DE67-15C7-424E-9360-3BCA80A8B05E
        'Column header : Beneficiary Date of Death
        Cw6HttpClient.CwApi.Doc.SetRowValForColumn(subformDoc, New ezjson.JSONValue(jHelperMethods.shortDateString(row.MedicareBeneficiaryDateOfDeath)), "Beneficiary Date of Death", 0)
        'Column header: Rx Disposition
        Cw6HttpClient.CwApi.Doc.SetRowValForColumn(subformDoc, New ezjson.JSONValue(row.RxCurrentDispositionCode), "Rx Disposition", 0)

        ' These totals are reset when an import starts, so each import reports its own counts.
        If row.RxCurrentDispositionCode = "01" Then
            code01Count += 1
        ElseIf row.RxCurrentDispositionCode = "SP" Then
            codeSPCount += 1
        ElseIf row.RxCurrentDispositionCode = "51" Then
            code51Count += 1
        End If

    End Sub

    'returns the pk of the contractor picklist value matching the given code.
    'If the code is not present in the picklist it is added and the lookup is repeated.
    Private Function getContractorValue(code As String) As String
        ' A blank contractor code saves a blank Contractor value and never adds a picklist entry.
        If code = "" Then Return ""

        Dim i As Integer = 0
        Do While i < Cw6HttpClient.CwApi.Doc.NumDocRows(ContractorValues)
            If CwApi.Doc.RowValFromColName(ContractorValues, "Code", i).Rval.GetKnownString = code Then
                ' A missing PK value becomes Integer.MinValue before it is turned into a string.
                Return jHelperMethods.nzInt(Cw6HttpClient.CwApi.Doc.RowValFromColName(ContractorValues, "PK", i).Rval.GetKnownDouble, Integer.MinValue).ToString
            End If
            i += 1
        Loop

        'no pk found add code to program picklist
        Dim newParamList = CwApi.ParamList.NewParamList(InputFileCreator.sessionInfo, "CST_Combo_Box_Value_Empty")
        CwApi.ParamList.SetParam(newParamList, "RecordPK", New ezjson.JSONValue("60b2b76d-c5d2-49cb-833b-4e2c663ddfd2"))
        Dim newPicklistValue = CwApi.CustomFields.emptyComboBoxValue(InputFileCreator.sessionInfo, "60b2b76d-c5d2-49cb-833b-4e2c663ddfd2")
        CwApi.CustomFields.addComboBoxValue(InputFileCreator.sessionInfo, "60b2b76d-c5d2-49cb-833b-4e2c663ddfd2", "Unknown_" & code, code)
        'clean the dictionary so it will be regenerated with the new value
        mValues = Nothing
        ' mValues was cleared above, so this lookup loads the picklist again from the server, now
        ' including the new code.
        Return getContractorValue(code)

    End Function

    ''' <summary>
    ''' The picklist is fetched once and cached in mValues until getContractorValue clears it after
    ''' adding a code.
    ''' </summary>
    Private ReadOnly Property ContractorValues As Generic.Dictionary(Of String, ezjson.JSONValue)
        Get
            If IsNothing(mValues) Then
                'get fresh copy from server
                Dim paramList = CwApi.ParamList.NewParamList(InputFileCreator.sessionInfo, "CST_Combo_Box_Values")
                CwApi.ParamList.SetParam(paramList, "LocationRFK", New ezjson.JSONValue("05"))
                CwApi.ParamList.SetParam(paramList, "RecordPK", New ezjson.JSONValue("60b2b76d-c5d2-49cb-833b-4e2c663ddfd2"))
                CwApi.ParamList.SetParam(paramList, "pageSize", New ezjson.JSONValue(-1.0))
                mValues = CwApi.CustomFields.getComboBoxValues(InputFileCreator.sessionInfo, "60b2b76d-c5d2-49cb-833b-4e2c663ddfd2", "05")
            End If
            Return mValues
        End Get
    End Property

    'given a partial pk extracted from the vendor supplied file, match it up to an actual client pk found in the database
    Private Function findClientPK(partialPK As String) As String
        For Each pk In mClients.Values
            ' Dashes are removed and case is ignored before the prefix test, so a partial key like
            ' "6ab12d3ab595" matches a PK of "6AB12D3A-B595-...". The first client in dictionary
            ' order that matches wins.
            If pk.Replace("-", "").ToUpper.StartsWith(partialPK.ToUpper) Then
                Return pk
            End If
        Next
        Return ""
    End Function

    Private Sub cmdResponseFile_Click(sender As Object, e As EventArgs) Handles cmdResponseFile.Click
        Dim dialog As New OpenFileDialog
        ' Any result other than Cancel takes the dialog's FileName.
        If dialog.ShowDialog <> DialogResult.Cancel Then
            txtCWFile.Text = dialog.FileName
        End If
    End Sub

    'make a dictionary of the primary keys of the clients in the client list report, keyed by the key itself
    Public Sub loadClientList()
        ' The report has to exist before its CSV is requested under the same PK.
        makeBasicReportIfNecessary()
        ' The dictionary is rebuilt on every load so that clients from an earlier import don't
        ' remain.
        mClients = New Generic.Dictionary(Of String, String)
        Try

            Dim repFileStream As CwApi.CwFileStream = CwApi.CustReport.GetReportCsvStream(InputFileCreator.sessionInfo, "FAAC158B-59B3-41EA-914E-9BB9EAB9AF4A", Nothing, Nothing, "", False, False)

            Using iFileReader = New Microsoft.VisualBasic.FileIO.TextFieldParser(repFileStream)

                iFileReader.Delimiters = New String() {","}
                Dim columns As String()
                'Skip the Header of the input file'
                iFileReader.ReadFields()
                Do While Not iFileReader.EndOfData

                    columns = iFileReader.ReadFields()
                    ' Column 1 is the client PK, following the select-field order in
                    ' makeBasicReportIfNecessary. It is the key too, so clients who share a
                    ' middle name (column 0) each keep their entry.
                    mClients(columns(1)) = columns(1)

                Loop

            End Using
        Catch ex As Exception
            fileCreator.WriteEvent("An error occurred getting clients: " & ex.Message & "...")
        End Try
    End Sub

    'create a basic report just in time to save the user work
    Private Sub makeBasicReportIfNecessary()
        ' This PK must stay the same as the one loadClientList passes to GetReportCsvStream.
        Dim CMSClientListPK As String = "FAAC158B-59B3-41EA-914E-9BB9EAB9AF4A"
        'make the report if not already made
        If Not CwApi.CustReport.customReportExists(InputFileCreator.sessionInfo, "CMS Client List") Then
            CwApi.CustReport.addReport(InputFileCreator.sessionInfo, CMSClientListPK, "CMS Client List", "01", "Used by the CMS import. Do not modify.")
            CwApi.CustReport.addReportSelectField(InputFileCreator.sessionInfo, CMSClientListPK, "middleName")
            CwApi.CustReport.addReportSelectField(InputFileCreator.sessionInfo, CMSClientListPK, "PK")
            ' Only clients with a non-null APA_Enrl_Date appear in the list, so other clients can
            ' never be matched.
            CwApi.CustReport.addNotNullReportCriterion(InputFileCreator.sessionInfo, CMSClientListPK, "APA_Enrl_Date", Nothing)
        End If
    End Sub
End Class
