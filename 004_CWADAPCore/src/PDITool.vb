' Runs a claims batch cycle: it fetches extract and accounting files from a remote server using an
' external transfer program, driven by generated batch and script files. Each download is filed
' into a per-batch folder under ClaimsDirectory, and then every batch folder is visited. A batch
' whose accounting file is complete becomes a PDI XML data set, built from a template schema plus
' client demographics from the report fetcher. That XML is split into one CSV per table, zipped
' and copied to PDI_Directory. Accounting templates, waiting notices and error files gathered
' along the way are uploaded back in one pass at the end, and all batch file names derive from one
' root path, so marker files decide what each later run does.
Imports System.Data
Imports System.IO
Imports System.IO.Compression
Imports SimpleSettings
Imports CwCsvHelper
Imports CWReportFetcher


Public Class PDITool
    ''' <summary>
    ''' Lock object for the PDI XML write; every caller locks on this same shared string instance,
    ''' so within the process one batch at a time deletes, rewrites and queues its PDI file.
    ''' </summary>
    Public Shared syncroot As String = ""
    ''' <summary>
    ''' Entry point; the three steps must run in this order, because sorting needs the fresh
    ''' downloads and the batch cycle needs the sorted folders. Any exception stops the remaining
    ''' steps and is only logged, not rethrown.
    ''' </summary>
    Public Shared Sub ProcessAllClaimsData()
        Try
            DownloadClaimsFTP()
            MoveAndProcessDataFiles()
            CycleThroughClaims()
        Catch ex As Exception
            SimpleLog.Instance.LogEvent(ex.Message, ex.StackTrace)
        End Try
    End Sub


    ''' <summary>
    ''' Sends the listed files by regenerating next.in and moveit.bat for an mput. It reuses the
    ''' same ftp\data staging folder as the download, so it must run after downloaded files have
    ''' been sorted away.
    ''' </summary>
    Private Shared Sub UploadClaimsFTP(pFilesToUpload As List(Of String))
        ' An empty list returns before touching the staging folder or starting the transfer
        ' program.
        If pFilesToUpload.Count = 0 Then Return
        Dim exeDir As String = AppDomain.CurrentDomain.BaseDirectory
        Dim ftpDir As String = Path.Combine(exeDir, "ftp")
        Dim dataDir As String = Path.Combine(ftpDir, "data")
        If Not Directory.Exists(ftpDir) Then Directory.CreateDirectory(ftpDir)
        If Not Directory.Exists(dataDir) Then Directory.CreateDirectory(dataDir)
        If Not File.Exists(Path.Combine(ftpDir, "xfer.exe")) Then Throw New Exception("xfer.exe must be in" & ftpDir)
        Dim nextInText As String = ""
        Dim moveitText As String
        Dim fileList As String
        ' The staging folder is emptied first because the script sends "*.*"; without this,
        ' leftovers would be uploaded too.
        For Each f In Directory.GetFiles(dataDir)
            File.Delete(f)
        Next
        For Each f In pFilesToUpload
            ' File.Copy does not overwrite, so two listed files with the same file name from
            ' different batch folders would throw here.
            File.Copy(f, Path.Combine(dataDir, Path.GetFileName(f)))
        Next
        ' The script is read line by line: user name, password, the transfer command, then quit.
        nextInText &= Settings.GetValue("MIClaimsUser") & vbCrLf
        nextInText &= Settings.GetValue("MIClaimsPW") & vbCrLf
        nextInText &= "mput *.*" & vbCrLf
        nextInText &= "quit" & vbCrLf
        SimpleLog.Instance.LogEvent("FTP Next in: " & Path.Combine(ftpDir, "next.in"))
        WriteText(nextInText, Path.Combine(ftpDir, "next.in"))
        ' The path root minus its last character gives the drive, e.g. "C:\" becomes "C:", so the
        ' batch switches drive before the cd below takes effect.
        moveitText = Path.GetPathRoot(dataDir).Substring(0, Path.GetPathRoot(dataDir).Length - 1) & vbCrLf
        moveitText &= "cd " & dataDir & vbCrLf
        ' The batch runs from ftp\data, so "..\xfer" and "..\next.in" resolve to the ftp folder
        ' checked above.
        moveitText &= "..\xfer -z -s:..\next.in " & Settings.GetValue("MIClaimsServer") & vbCrLf
        moveitText &= "cd " & exeDir & vbCrLf
        WriteText(moveitText, Path.Combine(ftpDir, "moveit.bat"))
        Dim ps As New ProcessStartInfo(Path.Combine(ftpDir, "moveit.bat"))
        ps.RedirectStandardError = False
        ps.RedirectStandardOutput = True
        ps.CreateNoWindow = False
        ps.WindowStyle = ProcessWindowStyle.Hidden
        ps.UseShellExecute = False
        SimpleLog.Instance.LogEvent("Attempt Upload")
        Dim pro As Process = Process.Start(ps)
        ' Standard output is read to the end before WaitForExit, so a full output pipe cannot
        ' stall the child while this thread waits; the text overwrites the same log file that the
        ' download writes.
        fileList = pro.StandardOutput.ReadToEnd()
        WriteText(fileList, Path.Combine(ftpDir, "claims_mi_output.txt"))
        pro.WaitForExit()
        SimpleLog.Instance.LogEvent("Upload Completed: " & pro.ExitCode)
        pro.Close()

    End Sub

    ''' <summary>
    ''' Builds the same script and batch pair as the upload, but fetches with mget and then mdelete,
    ''' so files taken in this run are removed from the server and not fetched again.
    ''' </summary>
    Private Shared Sub DownloadClaimsFTP()
        Dim exeDir As String = AppDomain.CurrentDomain.BaseDirectory
        Dim ftpDir As String = Path.Combine(exeDir, "ftp")
        Dim dataDir As String = Path.Combine(ftpDir, "data")
        If Not Directory.Exists(ftpDir) Then Directory.CreateDirectory(ftpDir)
        If Not Directory.Exists(dataDir) Then Directory.CreateDirectory(dataDir)
        If Not File.Exists(Path.Combine(ftpDir, "xfer.exe")) Then Throw New Exception("xfer.exe must be in" & ftpDir)
        Dim nextInText As String = ""
        nextInText &= Settings.GetValue("MIClaimsUser") & vbCrLf
        nextInText &= Settings.GetValue("MIClaimsPW") & vbCrLf
        nextInText &= "mget *.*" & vbCrLf
        nextInText &= "mdelete *.*" & vbCrLf
        nextInText &= "quit" & vbCrLf
        WriteText(nextInText, Path.Combine(ftpDir, "next.in"))
        ' First line switches to the drive of the data folder, e.g. "C:\" trimmed to "C:", then
        ' changes into the data folder where mget will save files.
        Dim moveitText As String = Path.GetPathRoot(dataDir).Substring(0, Path.GetPathRoot(dataDir).Length - 1) & vbCrLf & "cd " & dataDir & vbCrLf
        moveitText &= "..\xfer -z -s:..\next.in " & Settings.GetValue("MIClaimsServer") & vbCrLf
        moveitText &= "cd " & exeDir & vbCrLf
        WriteText(moveitText, Path.Combine(ftpDir, "moveit.bat"))

        ' Clear files
        For Each f In Directory.GetFiles(dataDir)
            ' Emptying the folder before the fetch means MoveAndProcessDataFiles sees only this
            ' run's downloads.
            File.Delete(f)
        Next
        Dim ps As New ProcessStartInfo(Path.Combine(ftpDir, "moveit.bat"))
        ps.RedirectStandardError = False
        ps.RedirectStandardOutput = True
        ps.CreateNoWindow = False
        ps.WindowStyle = ProcessWindowStyle.Hidden
        ps.UseShellExecute = False
        SimpleLog.Instance.LogEvent("Attempt Download")
        Dim pro As Process = Process.Start(ps)
        Dim fileList As String = pro.StandardOutput.ReadToEnd()
        WriteText(fileList, Path.Combine(ftpDir, "claims_mi_output.txt"))
        pro.WaitForExit()
        SimpleLog.Instance.LogEvent("Download Process Completed: " & pro.ExitCode)
        pro.Close()
    End Sub

    ''' <summary>
    ''' Returns the settings of the shared core instance on every call; callers use it both with and
    ''' without parentheses.
    ''' </summary>
    Private Shared Function Settings() As SimpleSettings.SimpleSettings
        Return CWADAPCore.Instance.Settings
    End Function

    ''' <summary>
    ''' Encrypts each extract in the folder that has no ".pgp" sibling yet and deletes the plain
    ''' file afterwards. An extract whose ".pgp" already exists is left unencrypted and kept. The
    ''' key file name is relative, so it resolves against the process's current directory.
    ''' </summary>
    Shared Sub EncryptTestClaimesFiles(pDirectory As String)
        If Not Directory.Exists(pDirectory) Then Directory.CreateDirectory(pDirectory)
        For Each f In Directory.GetFiles(pDirectory, "ADAP_clmxtrct*.dat")
            If Not File.Exists(f & ".pgp") Then
                OpenPGP.OpenPGP.EncryptFileFromPubKeyPath(f & ".pgp", f, "cw_adap_public.asc", False, True)
                File.Delete(f)
            End If
        Next
    End Sub
    ''' <summary>
    ''' Sorts downloads into batch folders by file type, then empties the staging folder, including
    ''' files that matched neither rule.
    ''' </summary>
    Private Shared Sub MoveAndProcessDataFiles()
        Dim exeDir As String = AppDomain.CurrentDomain.BaseDirectory
        Dim ftpDir As String = Path.Combine(exeDir, "ftp")
        Dim dataDir As String = Path.Combine(ftpDir, "data")
        Dim claimsDir As String
        For Each dataFile In Directory.GetFiles(dataDir)
            ' The ".DAT" test looks anywhere in the upper-cased full path, so a name such as
            ' "X.DAT.PGP" also takes this branch.
            If dataFile.ToUpper.IndexOf(".DAT") <> -1 Then
                ' A .DAT file whose name is shorter than the prefix is simply not an extract.
                If Path.GetFileName(dataFile).ToUpper.StartsWith("ADAP_clmxtrct_".ToUpper) Then
                    claimsDir = MakeClaimsDirIfNecessary(dataFile)
                    ' A new extract empties its batch folder, removing any earlier accounting
                    ' file, error files and PDI success marker, so the batch starts over on the
                    ' next cycle.
                    For Each existingFile In Directory.GetFiles(claimsDir)
                        File.Delete(existingFile)
                    Next
                    File.Copy(dataFile, Path.Combine(claimsDir, Path.GetFileName(dataFile)))
                End If
            ElseIf dataFile.ToUpper.IndexOf("_Accounting.txt".ToUpper) <> -1 Then
                Dim ClaimsRootDirectory As String = MakeClaimsDirIfNecessary(dataFile)
                If File.Exists(Path.Combine(ClaimsRootDirectory, Path.GetFileName(dataFile))) Then File.Delete(Path.Combine(ClaimsRootDirectory, Path.GetFileName(dataFile)))

                File.Copy(dataFile, Path.Combine(ClaimsRootDirectory, Path.GetFileName(dataFile)))

            Else

            End If
        Next
        SimpleLog.Instance.LogEvent("Finished Processing downloaded files")
        For Each f In Directory.GetFiles(dataDir)
            File.Delete(f)
        Next
    End Sub

    ''' <summary>
    ''' Each PDI file is handled independently: a failure writes that batch's PDI error file and
    ''' queues it for upload, and the loop moves on.
    ''' </summary>
    Private Shared Sub SubmitPDIFiles(pPDIFiles As List(Of String), pListOfUploadFiles As List(Of String))
        Dim errorText As String
        Dim fileRoot As String
        For Each pdiFile As String In pPDIFiles
            ' The PDI file sits in its batch folder, so its directory yields the same root that
            ' MakePDI_IfNecessaryAndIfAccuntingIsReady used to name it.
            fileRoot = MakeFileRoot(Path.GetDirectoryName(pdiFile))
            Try
                SimpleLog.Instance.LogEvent("Starting PDI Stuff")
                SimpleLog.Instance.LogEvent("file_root: " & fileRoot)
                ' The zip name matches what convertXMLToCSV returns, e.g. "ROOT_PDI.XML" becomes
                ' "ROOT_PDI.zip".
                If File.Exists(Path.Combine(Settings().GetValue("PDI_Directory"), Path.ChangeExtension(Path.GetFileName(pdiFile), ".zip"))) Then
                    File.Delete(Path.Combine(Settings().GetValue("PDI_Directory"), Path.ChangeExtension(Path.GetFileName(pdiFile), ".zip")))
                End If
                SimpleLog.Instance.LogEvent("Converting XML PDI file to zipped CSV Import.")
                Dim zipFileName As String = convertXMLToCSV(pdiFile)
                SimpleLog.Instance.LogEvent("ZIP File Name: " & zipFileName)
                SimpleLog.Instance.LogEvent("Copying: " & Path.Combine(Path.GetDirectoryName(pdiFile), zipFileName) & " To: " & Path.Combine(Settings().GetValue("PDI_Directory"), zipFileName))
                ' File.Copy does not overwrite, so a zip of the same name left in PDI_Directory by
                ' an earlier attempt was deleted above.
                File.Copy(Path.Combine(Path.GetDirectoryName(pdiFile), zipFileName), Path.Combine(Settings().GetValue("PDI_Directory"), zipFileName))
                ' The success file written here is the marker that makes later cycles skip this
                ' batch.
                errorText = Now.ToShortDateString & " " & Now.ToShortTimeString & vbCrLf
                errorText &= vbCrLf
                errorText &= "File uploaded to: " & Settings().GetValue("PDI_Directory") & vbCrLf

                WriteText(errorText, MakePDISuccessFileName(fileRoot))
                SimpleLog.Instance.LogEvent("File moved to PDI Directory.")

                'delete the folder the zip file was made from
                Directory.Delete(Path.Combine(Path.GetDirectoryName(pdiFile), Path.GetFileNameWithoutExtension(pdiFile)), True)
                SimpleLog.Instance.LogEvent("PDI Zip file folder deleted.")
            Catch ex As Exception
                errorText = Now.ToShortDateString & " " & Now.ToShortTimeString & vbCrLf
                errorText &= vbCrLf
                errorText &= ex.Message & vbCrLf
                errorText &= vbCrLf
                errorText &= ex.StackTrace & vbCrLf
                SimpleLog.Instance.LogEvent("Writing error file content: " & errorText)
                WriteText(errorText, MakePDIErrorFileName(fileRoot))
                pListOfUploadFiles.Add(MakePDIErrorFileName(fileRoot))
            End Try
        Next
    End Sub
    ''' <summary>
    ''' Reads the PDI XML into a DataSet and writes one CSV per table into a folder named after the
    ''' file. It zips that folder's contents without the folder itself and returns only the zip's
    ''' file name, not its path.
    ''' </summary>
    Private Shared Function convertXMLToCSV(fileName As String) As String
        Dim outputFileName As String = Path.GetFileNameWithoutExtension(fileName)
        SimpleLog.Instance.LogEvent("ofn: " & outputFileName)
        Dim dir As String = Path.Combine(Path.GetDirectoryName(fileName), outputFileName)
        SimpleLog.Instance.LogEvent("dir: " & dir)
        outputFileName &= ".zip"
        If Not Directory.Exists(dir) Then
            Try
                Directory.CreateDirectory(dir)
            Catch ex As Exception
                SimpleLog.Instance.LogEvent("Here's the error trying to create directory: " & dir)
            End Try
        End If
        Dim ds As New DataSet
        SimpleLog.Instance.LogEvent("Reading In XML Data")
        ' The XML carries its own schema, so tables and columns come back even for tables with no
        ' rows.
        ds.ReadXml(fileName)


        For Each dt As DataTable In ds.Tables
            SimpleLog.Instance.LogEvent("Converting table data: " & dt.TableName)
            ' A fresh writer per table keeps each CSV limited to that table.
            Dim csvWriter As New CwCsvWriter

            'first write the column headers
            For Each col As DataColumn In dt.Columns
                csvWriter.WriteField(col.ColumnName)
            Next
            csvWriter.NextRow()
            For Each row As DataRow In dt.Rows
                For Each col As DataColumn In dt.Columns
                    csvWriter.WriteField(IIf(IsNothing(row(col)), "", row(col).ToString))
                Next
                ' No row break follows the last data row, e.g. two rows give header, break, row 1,
                ' break, row 2; a table with no rows ends with the header and one break.
                If Not (dt.Rows.IndexOf(row) = dt.Rows.Count - 1) Then
                    csvWriter.NextRow()
                End If
            Next
            ' Each table's CSV is named after the table, e.g. table exp_client becomes
            ' exp_client.csv.
            writeToFile(csvWriter.ToString,
                        Path.Combine(dir,
                                     dt.TableName & ".csv"))
            SimpleLog.Instance.LogEvent("Successfully wrote file: " & dt.TableName & ".csv")
        Next

        SimpleLog.Instance.LogEvent("Zipping import file folder.")
        ' CreateFromDirectory throws if the zip file already exists, so one left by a failed
        ' submission is removed first.
        If File.Exists(Path.Combine(Path.GetDirectoryName(fileName), outputFileName)) Then File.Delete(Path.Combine(Path.GetDirectoryName(fileName), outputFileName))
        ZipFile.CreateFromDirectory(dir, Path.Combine(Path.GetDirectoryName(fileName), outputFileName), CompressionLevel.Fastest, False)

        Return outputFileName
    End Function

    ''' <summary>
    ''' Write errors are logged and rethrown, so a partial CSV is never zipped and submitted.
    ''' </summary>
    Private Shared Sub writeToFile(fileData As String, outputFilePath As String)
        ' clear the file if it exists
        Dim fs As FileStream
        fs = File.Create(outputFilePath)
        fs.Close()

        ' write to the file 
        Using writer As New StreamWriter(outputFilePath)
            Try
                writer.Write(fileData)
            Catch ex As Exception
                SimpleLog.Instance.LogEvent("Error writing file " & ex.Message)
                Throw
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Visits every batch folder and gathers upload and PDI lists; SubmitPDIFiles must run before
    ''' UploadClaimsFTP because it can add PDI error files to the upload list.
    ''' </summary>
    Private Shared Sub CycleThroughClaims()
        Dim uploadList As New List(Of String)
        Dim pdiList As New List(Of String)
        If Not Directory.Exists(Settings.GetValue("ClaimsDirectory")) Then Directory.CreateDirectory(Settings.GetValue("ClaimsDirectory"))
        For Each claimsDirectory In Directory.GetDirectories(Settings.GetValue("ClaimsDirectory"))
            SimpleLog.Instance.LogEvent("Processing claims directory: " & claimsDirectory)
            MakePDI_IfNecessaryAndIfAccuntingIsReady(claimsDirectory, uploadList, pdiList)
        Next
        SubmitPDIFiles(pdiList, uploadList)
        UploadClaimsFTP(uploadList)
    End Sub

    ''' <summary>
    ''' The batch folder name is the first 26 characters of the file name, upper-cased: the
    ''' 14-character prefix plus 12 more. A shorter name is taken whole.
    ''' An extract and its accounting file land together only if they share those 26 characters.
    ''' </summary>
    Private Shared Function MakeClaimsDirIfNecessary(pFile As String) As String
        Dim claimsRootDirectory As String = Settings.GetValue("ClaimsDirectory")
        Dim claimsLocalDirectory As String = Path.Combine(claimsRootDirectory,
                                                          Left(Path.GetFileName(pFile), "ADAP_clmxtrct_".Length + 12).ToUpper)
        If Not Directory.Exists(claimsRootDirectory) Then Directory.CreateDirectory(claimsRootDirectory)
        If Not Directory.Exists(claimsLocalDirectory) Then Directory.CreateDirectory(claimsLocalDirectory)
        Return claimsLocalDirectory
    End Function
    ''' <summary>
    ''' Appends the folder's own last path segment to itself, e.g. "...\ADAP_CLMXTRCT_ABCDEFGHIJKL"
    ''' gives "...\ADAP_CLMXTRCT_ABCDEFGHIJKL\ADAP_CLMXTRCT_ABCDEFGHIJKL". Every batch file name is
    ''' this root plus a suffix.
    ''' </summary>
    Private Shared Function MakeFileRoot(pClaimsFileDirectory As String)
        Dim pathBits() As String = pClaimsFileDirectory.Split(Path.DirectorySeparatorChar)
        Return Path.Combine(pClaimsFileDirectory, pathBits(pathBits.Length - 1))
    End Function

    ''' <summary>
    ''' Advances one batch a step per cycle. It skips the batch if it is already sent or has no
    ''' extract. Otherwise it generates or requeues the accounting file with a waiting notice, or,
    ''' once accounting is ready, builds the PDI XML and queues it. Failures become an error file
    ''' queued for upload.
    ''' </summary>
    Private Shared Sub MakePDI_IfNecessaryAndIfAccuntingIsReady(pClaimsFileDirectory As String, pFTPUploadList As List(Of String), pPDIUploadList As List(Of String))
        Try
            Dim fileRoot As String = MakeFileRoot(pClaimsFileDirectory)
            ' Old error files are removed on every visit, so the error files present afterwards
            ' come only from this cycle.
            If File.Exists(MakeErrorFileName(fileRoot)) Then File.Delete(MakeErrorFileName(fileRoot))
            If File.Exists(MakePDIErrorFileName(fileRoot)) Then File.Delete(MakePDIErrorFileName(fileRoot))
            'only send pdi files once
            If File.Exists(MakePDISuccessFileName(fileRoot)) Then
                Exit Sub
            End If
            ' The extract is found only if its copied name equals the folder name plus ".DAT",
            ' i.e. prefix plus 12 characters and ".DAT", compared without case on a
            ' case-insensitive file system.
            If Not File.Exists(MakeDecryptedFileName(fileRoot)) Then
                SimpleLog.Instance.LogEvent("No Decrypted File Name. Exiting.")
                Exit Sub
            End If
            ' A missing accounting file is generated from the extract and sent out together with a
            ' waiting notice; an uploaded file with the same root plus "_Accounting.txt" replaces
            ' it later.
            If Not File.Exists(MakeAccountingFileName(fileRoot)) Then
                ' It does not exist.  Make the accounting file
                Dim claimsReader As MagellanClaimsFile = New MagellanClaimsFile(MakeDecryptedFileName(fileRoot))
                claimsReader.WriteAccountingCategories(MakeAccountingFileName(fileRoot))
                pFTPUploadList.Add(MakeAccountingFileName(fileRoot))
                WriteError("Waiting for accounting information.", fileRoot)
                pFTPUploadList.Add(MakeErrorFileName(fileRoot))
                Exit Sub

            End If
            Dim acctFileManager As New AcctFileManager(MakeAccountingFileName(fileRoot))
            If Not acctFileManager.ReadyForProcessing Then
                ' It has not been filled in.  
                pFTPUploadList.Add(MakeAccountingFileName(fileRoot))
                WriteError("Waiting for accounting information.", fileRoot)
                pFTPUploadList.Add(MakeErrorFileName(fileRoot))
                Exit Sub
            End If

            Dim dsPDI As New DataSet
            ' Loads only the template's tables and columns; the rows are added below.
            dsPDI.ReadXmlSchema(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "PDI_Template.xml"))
            ' The rename must happen before the service rows are filled, because they write to the
            ' new name, which also becomes the CSV header.
            dsPDI.Tables("exp_service").Columns("srv_subservice").ColumnName = "srv_cs_1_def_code"
            ' The custom field column names come from settings; the Contains check keeps
            ' Columns.Add from throwing on a name the template already has.
            If Not dsPDI.Tables("exp_service").Columns.Contains(Settings().GetValue("CoPayCustomFieldBrandName")) Then dsPDI.Tables("exp_service").Columns.Add(Settings().GetValue("CoPayCustomFieldBrandName"), GetType(String))
            If Not dsPDI.Tables("exp_service").Columns.Contains(Settings().GetValue("CoPayCustomFieldNDCCode")) Then dsPDI.Tables("exp_service").Columns.Add(Settings().GetValue("CoPayCustomFieldNDCCode"), GetType(String))
            If Not dsPDI.Tables("exp_service").Columns.Contains(Settings().GetValue("CoPayCustomFieldDrugQuantity")) Then dsPDI.Tables("exp_service").Columns.Add(Settings().GetValue("CoPayCustomFieldDrugQuantity"), GetType(String))
            If Not dsPDI.Tables("exp_service").Columns.Contains(Settings().GetValue("CoPayCustomFieldPaymentSource")) Then dsPDI.Tables("exp_service").Columns.Add(Settings().GetValue("CoPayCustomFieldPaymentSource"), GetType(String))
            If Not dsPDI.Tables("exp_provider").Columns.Contains("prv_source") Then dsPDI.Tables("exp_provider").Columns.Add("prv_source", GetType(String))
            ' Columns added by name only are String columns. These have no Contains check, so the
            ' template must not already define them, or Add throws.
            dsPDI.Tables("exp_service").Columns.Add("first_name")
            dsPDI.Tables("exp_service").Columns.Add("last_name")
            dsPDI.Tables("exp_service").Columns.Add("gender_cs_def_code")
            dsPDI.Tables("exp_service").Columns.Add("dob")

            dsPDI.Tables("exp_drug_payment").Columns.Add("first_name")
            dsPDI.Tables("exp_drug_payment").Columns.Add("last_name")
            dsPDI.Tables("exp_drug_payment").Columns.Add("gender_cs_def_code")
            dsPDI.Tables("exp_drug_payment").Columns.Add("dob")


            ' Add Exp_provider record 
            Dim exp_provider_row As DataRow = dsPDI.Tables("exp_provider").NewRow
            exp_provider_row("prv_name") = "Example Provider"
            exp_provider_row("prv_source") = "Default CSV"
            dsPDI.Tables("exp_provider").Rows.Add(exp_provider_row)


            Dim reader As MagellanClaimsFile = New MagellanClaimsFile(MakeDecryptedFileName(fileRoot))
            Dim clientList As List(Of String) = reader.UniqueClientIDs
            SimpleLog.Instance.LogEvent("Requesting client data.")
            Dim demographicsForAllClients As Dictionary(Of String, Dictionary(Of String, ezjson.JSONValue)) = _
                ReportFetcher.Instance.GetClientData(clientList)
            SimpleLog.Instance.LogEvent("After Requesting client data.")

            dsPDI.Tables("exp_client").Columns("cln_gender").ColumnName = "cln_gender_cs_def_code"
            Dim demog As Dictionary(Of String, ezjson.JSONValue)
            For Each clientId As String In clientList
                ' Every client ID must be a key of the returned dictionary, since Item throws for
                ' a missing key and the whole batch goes to the error path. A key present with a
                ' Nothing value is handled below.
                demog = demographicsForAllClients.Item(clientId)
                Dim row As DataRow = dsPDI.Tables("exp_client").NewRow
                row("cln_pk") = clientId
                row("cln_client_id") = clientId
                If demog IsNot Nothing Then
                    row("cln_last_name") = Cw6HttpClient.CwApi.Doc.RowValFromColName(demog, "lastName").Rval.GetKnownString
                    row("cln_first_name") = Cw6HttpClient.CwApi.Doc.RowValFromColName(demog, "firstName").Rval.GetKnownString
                    ' DateTime.Parse uses the current culture and throws on an unparseable value,
                    ' which fails the batch.
                    row("cln_dob") = DateTime.Parse(Cw6HttpClient.CwApi.Doc.RowValFromColName(demog, "dob").Rval.GetKnownString)
                    row("cln_gender_cs_def_code") = Cw6HttpClient.CwApi.Doc.RowValFromColName(demog, "genderKey").Rval.GetKnownString
                End If
                dsPDI.Tables("exp_client").Rows.Add(row)
                For Each magrow In reader.RowsForClientID(clientId)
                    ' Lines with a zero paid amount produce no row. "ADAP Secondary" lines become
                    ' co-pay service rows; all others become drug payment rows.
                    If magrow.ADAP_PAID_AMOUNT <> 0 Then
                        If magrow.CalcCoPay = "ADAP Secondary" Then
                            Dim servicerow As DataRow = dsPDI.Tables("exp_service").NewRow
                            servicerow("srv_pk") = magrow.LineNumber.ToString
                            servicerow("srv_cln_fk") = clientId
                            servicerow("srv_delete") = False.ToString
                            servicerow("srv_cs_1_def_code") = "DRUG_CO_PAY"
                            servicerow("srv_subservice_label") = "DRUG_CO_PAY"
                            servicerow("srv_quantity") = magrow.DAYS_SUPPLY_WITH_SIGN_ADJUSTMENT
                            servicerow("srv_date") = magrow.DATE_OF_SERVICE
                            ' The price is the paid amount per supply day, e.g. 30 paid over 10
                            ' days gives 3.0. Multiplied by the signed day count as quantity, it
                            ' reproduces the signed payment.
                            servicerow("srv_price") = Math.Round(Math.Abs(magrow.ADAP_PAID_AMOUNT_ABS / magrow.DAYS_SUPPLY_WITH_SIGN_ADJUSTMENT), 4)
                            servicerow(Settings().GetValue("CoPayCustomFieldBrandName")) = magrow.DRUG_BRAND
                            servicerow(Settings().GetValue("CoPayCustomFieldNDCCode")) = magrow.NDC
                            servicerow(Settings().GetValue("CoPayCustomFieldDrugQuantity")) = magrow.QUANTITY_WITH_SIGN_ADJUSTMENT.ToString
                            ' The payment source comes from the accounting file, looked up by the
                            ' line's key and paid amount and by whether the transaction code
                            ' differs from "B2".
                            servicerow(Settings().GetValue("CoPayCustomFieldPaymentSource")) = acctFileManager.GetAccountingCode(magrow.AccountingKey, magrow.ADAP_PAID_AMOUNT, magrow.TRANSACTION_CD <> "B2")
                            ' A row whose price times quantity is zero is dropped.
                            If servicerow("srv_price") * servicerow("srv_quantity") <> 0 Then
                                dsPDI.Tables("exp_service").Rows.Add(servicerow)
                            End If
                            ' The row object is the same one added to the table, so these later
                            ' assignments still reach the table; for a dropped row they go
                            ' nowhere.
                            servicerow("first_name") = Cw6HttpClient.CwApi.Doc.RowValFromColName(demog, "firstName").Rval.GetKnownString
                            servicerow("last_name") = Cw6HttpClient.CwApi.Doc.RowValFromColName(demog, "lastName").Rval.GetKnownString
                            servicerow("gender_cs_def_code") = Cw6HttpClient.CwApi.Doc.RowValFromColName(demog, "genderKey").Rval.GetKnownString
                            servicerow("dob") = Cw6HttpClient.CwApi.Doc.RowValFromColName(demog, "dob").Rval.GetKnownString


                        Else
                            Dim servicerow As DataRow = dsPDI.Tables("exp_drug_payment").NewRow
                            servicerow("drg_py_pk") = magrow.LineNumber.ToString
                            servicerow("drg_py_cln_fk") = clientId
                            servicerow("drg_py_delete") = False
                            servicerow("drg_py_ndc") = magrow.NDC
                            servicerow("drg_py_date") = magrow.DATE_OF_SERVICE
                            servicerow("drg_py_quantity") = magrow.QUANTITY_WITH_SIGN_ADJUSTMENT
                            ' The unit price excludes the dispensing fee, e.g. paid 55, fee 5 and
                            ' quantity 10 give (55 - 5) / 10 = 5.0.
                            servicerow("drg_py_unit_price") = Math.Round(Math.Abs((magrow.ADAP_PAID_AMOUNT_ABS - Math.Abs(magrow.DISPENSING_FEE)) / Math.Abs(magrow.QUANTITY_WITH_SIGN_ADJUSTMENT)), 4)
                            ' When the payment is below the fee, the whole payment is recorded as
                            ' the fee and the unit price becomes 0, e.g. paid 3 with fee 5 gives
                            ' fee 3.
                            If magrow.ADAP_PAID_AMOUNT_ABS < Math.Abs(magrow.DISPENSING_FEE) Then
                                servicerow("drg_py_dispense_fee") = magrow.ADAP_PAID_AMOUNT_ABS
                                servicerow("drg_py_unit_price") = 0
                            Else
                                servicerow("drg_py_dispense_fee") = Math.Abs(magrow.DISPENSING_FEE)
                            End If
                            ' A negative quantity makes the fee negative too, e.g. quantity -10
                            ' with fee 5 gives -5, matching a total of 5.0 * -10 = -50.
                            If servicerow("drg_py_quantity") < 0 Then servicerow("drg_py_dispense_fee") *= -1
                            ' The total covers drug units only; the fee is stored apart, so total
                            ' plus fee gives back the paid amount, e.g. 50 + 5 = 55.
                            servicerow("drg_py_total") = Math.Round(servicerow("drg_py_unit_price") * servicerow("drg_py_quantity"), 4)
                            servicerow("drg_py_dispenser_code") = acctFileManager.GetAccountingCode(magrow.AccountingKey, magrow.ADAP_PAID_AMOUNT, magrow.TRANSACTION_CD <> "B2")
                            servicerow("drg_py_funding_code") = "ADAP"
                            servicerow("drg_py_duration") = Math.Abs(magrow.DAYS_SUPPLY_WITH_SIGN_ADJUSTMENT)
                            ' A line whose units plus fee come to zero is not added.
                            If servicerow("drg_py_quantity") * servicerow("drg_py_unit_price") + servicerow("drg_py_dispense_fee") <> 0 Then
                                dsPDI.Tables("exp_drug_payment").Rows.Add(servicerow)
                            End If
                            servicerow("first_name") = Cw6HttpClient.CwApi.Doc.RowValFromColName(demog, "firstName").Rval.GetKnownString
                            servicerow("last_name") = Cw6HttpClient.CwApi.Doc.RowValFromColName(demog, "lastName").Rval.GetKnownString
                            servicerow("gender_cs_def_code") = Cw6HttpClient.CwApi.Doc.RowValFromColName(demog, "genderKey").Rval.GetKnownString
                            servicerow("dob") = Cw6HttpClient.CwApi.Doc.RowValFromColName(demog, "dob").Rval.GetKnownString
                        End If
                    End If
                Next

            Next
            SimpleLog.Instance.LogEvent("Writing PDI File :" & MakePDIFileName(fileRoot))
            ' Delete, write and queue happen under one lock, so two callers cannot interleave on
            ' the same PDI file name.
            SyncLock syncroot
                If File.Exists(MakePDIFileName(fileRoot)) Then
                    SimpleLog.Instance.LogEvent("PDI File Exists. Deleting:" & MakePDIFileName(fileRoot))
                    File.Delete(MakePDIFileName(fileRoot))
                End If
                ' Writing the schema with the data lets convertXMLToCSV rebuild every table and
                ' column on read.
                dsPDI.WriteXml(MakePDIFileName(fileRoot), XmlWriteMode.WriteSchema)
                pPDIUploadList.Add(MakePDIFileName(fileRoot))
            End SyncLock
        Catch ex As Exception
            ' The error file is overwritten with the exception text and queued for upload; an
            ' exception thrown while writing it leaves this method and ends the whole cycle at
            ' ProcessAllClaimsData's handler.
            WriteError(ex.Message & vbCrLf & ex.StackTrace, MakeFileRoot(pClaimsFileDirectory))
            pFTPUploadList.Add(MakeErrorFileName(MakeFileRoot(pClaimsFileDirectory)))
            SimpleLog.Instance.LogEvent(ex.Message, ex.StackTrace)
        End Try
    End Sub
    ''' <summary>
    ''' Replaces the file with the given text; write failures are logged and rethrown after the
    ''' writer is closed in Finally.
    ''' </summary>
    Public Shared Sub WriteText(pText As String, pFilePathAndName As String)
        If File.Exists(pFilePathAndName) Then File.Delete(pFilePathAndName)
        Dim writer As StreamWriter = New StreamWriter(pFilePathAndName)
        Try
            writer.Write(pText)
            writer.Flush()
        Catch ex As Exception
            SimpleLog.Instance.LogEvent("WriteText error: " & ex.Message)
            Throw ex
        Finally
            writer.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Overwrites the batch's error file with a timestamp line, a blank line and the given text.
    ''' </summary>
    Private Shared Sub WriteError(pErrorText As String, pClaimsRoot As String)
        Dim errorText As String
        errorText = Now.ToShortDateString & " " & Now.ToShortTimeString & vbCrLf
        errorText &= vbCrLf
        errorText &= pErrorText
        WriteText(errorText, MakeErrorFileName(pClaimsRoot))
    End Sub
    ''' <summary>
    ''' These helpers append fixed suffixes to a batch root, e.g. ".DAT" for the extract,
    ''' "_Accounting.txt", "_Error.txt", "_PDI_Error.txt", "_PDI_Success.txt" and "_PDI.XML", so
    ''' every step finds a batch's files by root alone.
    ''' </summary>
    Private Shared Function MakeDecryptedFileName(pClaimsRoot As String) As String
        Return pClaimsRoot & ".DAT"
    End Function
    Private Shared Function MakeEcryptedFileName(pClaimsRoot As String) As String
        Return pClaimsRoot & ".DAT.PGP"
    End Function
    Private Shared Function MakeAccountingFileName(pClaimsRoot As String) As String
        Return pClaimsRoot & "_Accounting.txt"
    End Function
    Private Shared Function MakeErrorFileName(pClaimsRoot As String) As String
        Return pClaimsRoot & "_Error.txt"
    End Function
    Private Shared Function MakePDIErrorFileName(pClaimsRoot As String) As String
        Return pClaimsRoot & "_PDI_Error.txt"
    End Function
    Private Shared Function MakePDISuccessFileName(pClaimsRoot As String) As String
        Return pClaimsRoot & "_PDI_Success.txt"
    End Function
    Private Shared Function MakePDIFileName(pClaimsRoot As String) As String
        Return pClaimsRoot & "_PDI.XML"
    End Function

End Class
