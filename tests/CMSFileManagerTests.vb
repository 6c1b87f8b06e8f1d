Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Windows.Forms
Imports CAREWare_CMS_File_Manager

Public Class CMSFileManagerTests
    Implements IDisposable

    Private ReadOnly standIn As New StandIn()
    Private form As InputFileCreator

    ''' <summary>
    ''' xUnit builds a new instance of this class for each test and calls Dispose after it, so every
    ''' test starts with its own shown form and its own standIn.
    ''' </summary>
    Public Sub New()
        Ui.Run(Sub()
                   form = New InputFileCreator()
                   form.Show()
               End Sub)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Ui.Run(Sub() form.Dispose())
        standIn.Dispose()
    End Sub

    ''' <summary>
    ''' The listbox items are joined with line feeds so that Assert.Contains can find a message
    ''' inside any one logged line.
    ''' </summary>
    Private Function Events() As String
        Dim text As String = ""
        Ui.Run(Sub() text = String.Join(vbLf, form.Listbox1.Items.Cast(Of Object)))
        Return text
    End Function

    Private Sub Connect(Optional password As String = "<password>")
        Ui.Run(Sub()
                   form.CreateInputFile1.txtServerAddress.Text = "localhost"
                   form.CreateInputFile1.txtPort.Text = standIn.Port.ToString()
                   form.CreateInputFile1.txtUserName.Text = "DEMOUSER"
                   form.CreateInputFile1.txtPassword.Text = password
                   form.CreateInputFile1.cmdConnect.PerformClick()
               End Sub)
    End Sub

    <Fact>
    Public Sub Start_OpensTheWindowWithItsImages()
        Ui.Run(Sub()
                   Assert.True(form.Visible)
                   Assert.NotNull(form.PictureBox1.Image)
                   Assert.NotNull(form.PictureBox2.BackgroundImage)
                   Assert.Equal(2, form.ImageList1.Images.Count)
                   Assert.True(form.CreateInputFile1.Visible)
                   ' The create-input link stays disabled until a connection succeeds;
                   ' Connect_LogsIn_OrWritesTheError checks that it is enabled afterwards.
                   Assert.False(form.lnkCreateInput.Enabled)
               End Sub)
    End Sub

    <Fact>
    Public Sub Connect_LogsIn_OrWritesTheError()
        Connect("wrong")
        Assert.Contains("An error occurred during connection: Invalid user name or password", Events())
        Connect()
        Assert.Contains("Connected to CAREWare business tier", Events())
        Ui.Run(Sub() Assert.True(form.lnkCreateInput.Enabled))
        Assert.Equal("MELLEZA - ADAP", InputFileCreator.sessionInfo.DomainName)
        ' A successful connection is expected to save the port it used to the application's
        ' settings.
        Assert.Equal(standIn.Port, CAREWare_CMS_File_Manager.My.MySettings.Default.Port)
    End Sub

    <Fact>
    Public Sub InputFileSettings_AreSaved_AndShownAgain()
        Ui.Run(Sub()
                   Dim f As New InputFileSettings()
                   f.Show()
                   f.txtGUID.Text = "guid-1"
                   f.txtUniqueID.Text = "uniq"
                   f.cmbExportType.SelectedIndex = 2
                   f.ckTestData.Checked = False
                   ' Button1 saves the entered values. A second InputFileSettings then shows them
                   ' again, which proves they were written to the settings and read back on load.
                   f.Button1.PerformClick()
                   Dim again As New InputFileSettings()
                   again.Show()
                   Assert.Equal("guid-1", again.txtGUID.Text)
                   Assert.Equal(2, again.cmbExportType.SelectedIndex)
                   again.Close()
               End Sub)
        Assert.Equal("guid-1", CAREWare_CMS_File_Manager.My.MySettings.Default.GUID)
    End Sub

    <Fact>
    Public Sub PickedFolder_GetsTheNameFromTheSettings_AndTheLog()
        Dim s As CAREWare_CMS_File_Manager.My.MySettings = CAREWare_CMS_File_Manager.My.MySettings.Default
        ' The five settings are saved here and restored in Finally, because this test changes the
        ' shared application settings.
        Dim saved As Object() = {s.GUID, s.RACFID, s.ExportType, s.UNIQUEID, s.TestData}
        Dim name As String = Nothing
        Try
            s.GUID = "abc-guid" : s.RACFID = "" : s.ExportType = 2 : s.UNIQUEID = "u1" : s.TestData = False
            ' generateInputFileName is not public, so it is reached through reflection. It takes
            ' no arguments, hence Nothing.
            name = CStr(GetType(InputFileCreator).GetMethod("generateInputFileName", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(form, Nothing))
            ' Traced from the settings just set: the GUID is upper-cased, an empty RACFID gives
            ' NONE, and ExportType 2 gives SPAP with M. UNIQUEID u1 becomes U1, and TestData False
            ' ends the name in P.
            Assert.Equal("ABC-GUID.NONE.SPAP.M.U1.FUTURE.P", name)
            s.RACFID = "racf" : s.ExportType = 9 : s.TestData = True
            ' With RACFID racf, ExportType 9 and TestData True, the name carries RACF, still SPAP
            ' but an empty field where M stood, and ends in T.
            Assert.Equal("ABC-GUID.RACF.SPAP..U1.FUTURE.T", GetType(InputFileCreator).GetMethod("generateInputFileName", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(form, Nothing))
        Finally
            ' InputFileSettings_Load throws on ExportType 9; a later test that opens it must not meet it.
            s.GUID = saved(0) : s.RACFID = saved(1) : s.ExportType = saved(2) : s.UNIQUEID = saved(3) : s.TestData = saved(4)
        End Try

        ' What "..." and "Write log to file" do once their dialog has a path.
        Ui.Run(Sub() form.WriteEvent("first event"))
        ' The file name built above is reused for the log file.
        Dim log As String = Path.Combine(TestDirs.Make("log"), name & ".log")
        GetType(InputFileCreator).GetMethod("saveLogToFile", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(form, {log})
        ' The last event written must end the file, followed by CRLF.
        Assert.EndsWith("first event" & vbCrLf, File.ReadAllText(log))
    End Sub

    <Fact>
    Public Sub CreateFile_WritesHeaderOneRowPerClientAndTrailer()
        Connect()
        Dim jane = standIn.Server.Table("Clients")(0)
        Dim target As String = Path.Combine(TestDirs.Make("cms"), "input.txt")
        Ui.Run(Sub()
                   Ui.Raise(form, "lnkCreateInput_LinkClicked")
                   form.txtCWFile.Text = target
                   form.cmdCreateFile.PerformClick()
               End Sub)
        Assert.Contains("File successfully created.", Events())
        Assert.Single(standIn.Server.Table("Reports").FindAll(Function(r) r("Name").GetKnownString() = "CMS Input File Report"))

        Dim doc As New ADAPFixedWidthDocument()
        doc.LoadFromFile(target)
        Assert.Equal("H0", doc.HeaderRow.HeaderIndicator)
        Assert.Equal(Date.Today, doc.HeaderRow.FileDate)
        ' The header's date is today, and the trailer's record count equals the number of data
        ' rows, which is 2.
        Assert.Equal(2, doc.contentRows.Count)
        Assert.Equal(2, doc.FooterRow.RecordCount)
        Dim row As ADAPFixedWidthDataRow = doc.contentRows(0)
        ' SSN and RXID_Policy are both expected to hold the same nine digits.
        ' CreateFile_LogsAnSsnThatDoesNotParse shows that this value is read from the client's
        ' middleName.
        Assert.Equal("123456789", row.SSN)
        Assert.Equal("123456789", row.RXID_Policy)
        Assert.Equal("Sample", row.Surname)
        Assert.Equal("J", row.FirstInitial)
        Assert.Equal(New Date(1980, 5, 1), row.DOB)
        Assert.Equal("2", row.SexCode)
        ' The document control number is the client PK with its hyphens dropped, cut to 15
        ' characters. For example, 6AB12D3A-B595-4D95-A50F-… gives 6AB12D3AB5954D9.
        Assert.Equal("6AB12D3AB5954D9", row.DocumentControlNumber)
        Assert.Equal("Doughn", doc.contentRows(1).Surname)
        Assert.Equal(New Date(2025, 6, 30), doc.contentRows(1).TerminationDate)
    End Sub

    <Fact>
    Public Sub CreateFile_LogsAnSsnThatDoesNotParse_AndStillWritesTheRow_AsWithNoFirstName()
        standIn.Server.Table("Clients")(0)("middleName") = New ezjson.JSONValue("12AB")
        standIn.Server.Table("Clients")(0)("firstName") = New ezjson.JSONValue("")
        Connect()
        Dim target As String = Path.Combine(TestDirs.Make("cms"), "input.txt")
        Ui.Run(Sub()
                   form.txtCWFile.Text = target
                   form.cmdCreateFile.PerformClick()
               End Sub)
        ' A middleName that is not all digits is expected to log two messages, one for the SSN and
        ' one for the RxID. The row is still written with an empty SSN, and the trailer still
        ' counts both clients.
        Assert.Contains("Malformed SSN found. Value was :12AB", Events())
        Assert.Contains("Unable to set the RxID could not parse: 12AB", Events())
        Dim doc As New ADAPFixedWidthDocument()
        doc.LoadFromFile(target)
        Assert.Equal("", doc.contentRows(0).SSN)
        Assert.Equal("", doc.contentRows(0).FirstInitial.Trim())
        Assert.Equal(2, doc.FooterRow.RecordCount)
    End Sub

    Private Shared Function ResponseRow(dcn As String, contractor As String, disposition As String) As ADAPFixedWidthDataRow
        ' Every response row gets the same SSN and the same two Part D dates. Only the control
        ' number, the contractor and the disposition code differ between rows.
        Dim r As New ADAPFixedWidthDataRow(248)
        r.DocumentControlNumber = dcn
        r.SSN = "111223333"
        r.CurrentMedicarePartDContractorNumber = contractor
        r.RxCurrentDispositionCode = disposition
        r.PartDEligibilityStartDate = New Date(2026, 1, 1)
        r.CurrentPartDEnrollmentDate = New Date(2025, 12, 1)
        Return r
    End Function

    <Fact>
    Public Sub ImportResponseFile_AddsSubformRecords_AndReportsUnmatchedRows()
        Dim file As String = Path.Combine(TestDirs.Make("resp"), "response.txt")
        Dim doc As New ADAPFixedWidthDocument()
        doc.HeaderRow = New ADAPFixedWidthHeaderRow(248)
        doc.FooterRow = New ADAPFixedWidthFooterRow(248)
        ' The first control number matches the first client's PK prefix, as traced in
        ' CreateFile_WritesHeaderOneRowPerClientAndTrailer. The zero control number matches no
        ' client and so is logged as unmatched.
        doc.addContentRow(ResponseRow("6AB12D3AB5954D9", "H5678", "01"))
        doc.addContentRow(ResponseRow("F3BE87FF003E4F6", "Z9999", "SP"))
        doc.addContentRow(ResponseRow("000000000000000", "S1234", "51"))
        doc.FooterRow.RecordCount = 3
        doc.SaveToFile(file)
        ' Both clients in the list have the same middle name, its first column.
        standIn.Server.Table("Clients")(1)("middleName") = standIn.Server.Table("Clients")(0)("middleName")

        Connect()
        Ui.Run(Sub()
                   Ui.Raise(form, "lnkImportResponse_LinkClicked")
                   form.ImportResponseFile1.txtCWFile.Text = file
                   form.ImportResponseFile1.cmdImportFile.PerformClick()
               End Sub)
        Dim log As String = Events()
        Assert.Contains("Unmatched client record found document control number: 000000000000000 SSN: 111223333", log)
        ' Each disposition code is counted only for matched rows, so code 51, which is carried
        ' only by the unmatched row, counts 0.
        Assert.Contains("Code 01 Count: 1", log)
        Assert.Contains("Code SP Count: 1", log)
        Assert.Contains("Code 51 Count: 0", log)

        Dim records = standIn.Server.Table("CST_Subform")
        ' One subform record is expected for each matched row, in file order, and none for the
        ' unmatched row.
        Assert.Equal(2, records.Count)
        Assert.Equal("6AB12D3A-B595-4D95-A50F-408825A9815B", records(0)("ClientPK").GetKnownString())
        Assert.Equal("2", records(0)("Contractor").GetKnownString())
        Assert.Equal("1/1/2026", records(0)("Eligibility Start Date").GetKnownString())
        ' Dates are expected in month/day/year form without leading zeros. ResponseRow sets no
        ' termination date, so that field stays empty.
        Assert.Equal("12/1/2025", records(0)("Enrollment Date").GetKnownString())
        Assert.Equal("", records(0)("Termination Date").GetKnownString())
        Assert.Equal("3", records(1)("Contractor").GetKnownString())
        Dim added = standIn.Server.Table("ComboBoxValues").Last()
        Assert.Equal("Z9999", added("Code").GetKnownString())
        Assert.Equal("Unknown_Z9999", added("Label").GetKnownString())
    End Sub

    <Fact>
    Public Sub UploadFile_SendsThePickedFileToTheFtpServer()
        Dim served As String = TestDirs.Make("ftproot")
        ' Binding to port 0 lets the system pick a free port. The listener is stopped at once so
        ' that the FTP server can take that port.
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port As Integer = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        ' pyftpdlib serves the given folder with write access (-w) for the single user cms with
        ' password secret, bound to loopback on the chosen port.
        Dim ftp As Process = Process.Start(New ProcessStartInfo("/usr/bin/python3", "-m pyftpdlib -i 127.0.0.1 -p " & port & " -w -d " & served & " -u cms -P secret") With {.UseShellExecute = False, .RedirectStandardError = True})
        Try
            ' The loop tries to connect every 100 ms until a connection succeeds. After 10 seconds
            ' the exception filter no longer matches, so the SocketException escapes and fails the
            ' test.
            Dim deadline As Date = Now.AddSeconds(10)
            Do
                Try
                    Using c As New TcpClient("127.0.0.1", port)
                    End Using
                    Exit Do
                Catch ex As SocketException When Now < deadline
                    Threading.Thread.Sleep(100)
                End Try
            Loop
            Dim upload As String = Path.Combine(TestDirs.Make("up"), "input.txt")
            File.WriteAllText(upload, "H0 file body")
            Dim status As String = ""
            Ui.Run(Sub()
                       Dim f As New ftpUploader()
                       f.Show()
                       f.txtFile.Text = upload
                       f.txtServer.Text = "127.0.0.1"
                       f.txtPort.Text = port.ToString()
                       f.txtUser.Text = "cms"
                       f.txtPassword.Text = "secret"
                       ' Secure mode is switched off because the FTP server here is started
                       ' without TLS.
                       f.ckSecure.Checked = False
                       f.cmdUpload.PerformClick()
                       status = f.lblStatus.Text
                       f.Close()
                   End Sub)
            Assert.StartsWith("Uploaded input.txt", status)
            ' The uploaded bytes must arrive under the same file name in the served folder. The
            ' FTP user and port used for the upload are expected to be saved to the settings.
            Assert.Equal("H0 file body", File.ReadAllText(Path.Combine(served, "input.txt")))
            Assert.Equal("cms", CAREWare_CMS_File_Manager.My.MySettings.Default.FTPUser)
            Assert.Equal(port, CAREWare_CMS_File_Manager.My.MySettings.Default.FTPPort)
        Finally
            ' The FTP server is killed even when an assertion fails, so it does not outlive the
            ' test.
            ftp.Kill()
        End Try
    End Sub

    <Fact>
    Public Sub Exit_LogsOut()
        Connect()
        ' The session is captured before Exit, because Exit is expected to log it out.
        Dim sess As Cw6HttpClient.CwApiSession = InputFileCreator.sessionInfo
        Ui.Run(Sub() Ui.Raise(form, "lnkExit_LinkClicked"))
        Assert.Contains("Invalid session token", Assert.ThrowsAny(Of Exception)(Sub() Cw6HttpClient.CwApi.Client.clientSearch(sess, "", "*", "", "", "", "", False)).Message)
    End Sub
End Class
