' Runs a background job on a 20-second timer that builds a caret-delimited eligibility file from a
' fetched report, encrypts it with a PGP public key, and uploads it through a generated batch
' script that calls xfer.exe; it also starts claims processing and an eligibility update fetch.
' Instance() creates the single shared object, whose constructor hooks the change events of the
' two settings stores and starts the timer. Each tick first makes sure the local private key file
' exists, then runs the eligibility and claims checks when their on/off settings are "True". Each
' check does real work only after its own interval in minutes has passed since its last run, and
' both checks lock on the instance.
Imports System.IO
Imports System.IO.Path
Imports System.Threading
Public Class CWADAPCore
    ''' <summary>
    ''' Shared singleton, created on the first Instance() call and reused afterwards.
    ''' </summary>
    Private Shared mCWADAPCore As CWADAPCore = Nothing
    ''' <summary>
    ''' Filled on the first BaseDirectory() call and returned from then on.
    ''' </summary>
    Private cache_dir_name As String = ""

    ''' <summary>
    ''' Creating the object also starts its timer, so the first call here starts the periodic
    ''' processing; later calls only return the same object.
    ''' </summary>
    Public Shared Function Instance() As CWADAPCore
        If mCWADAPCore Is Nothing Then
            mCWADAPCore = New CWADAPCore
            SimpleSettings.SimpleLog.Instance.LogEvent("Service started.", "")
        End If
        Return mCWADAPCore
    End Function
    Private mTimer As Timers.Timer
    ''' <summary>
    ''' Set for the length of a tick so that a tick arriving while the previous one still runs is
    ''' skipped rather than run alongside it.
    ''' </summary>
    Private mProcessing As Boolean = False
    ''' <summary>
    ''' Starting at Date.MinValue makes the first claims check after startup run at once, because
    ''' the elapsed minutes are huge.
    ''' </summary>
    Private mLastClaimsFileCheck As Date = Date.MinValue
    Private mLastFileCheck As Date = Date.MinValue
    ''' <summary>
    ''' Guards Settings() so that SettingsDefaults is applied only once per instance; mDataInit does
    ''' the same for Data().
    ''' </summary>
    Private mSettingInit As Boolean = False
    Private mDataInit As Boolean = False

    Private Sub New()
        ' Calling Settings() and Data() here also applies their defaults before the timer can
        ' fire.
        AddHandler Settings().SettingsChanged, AddressOf SettingsChangeEvent
        AddHandler Data().SettingsChanged, AddressOf DataChangeEvent


        ' Interval is in milliseconds: 20000 gives a tick every 20 seconds. The real work is paced
        ' by the minute intervals checked inside each file check, not by this value.
        mTimer = New Timers.Timer(20000)
        AddHandler mTimer.Elapsed, AddressOf TimerEvent

        mTimer.Start()

    End Sub

    Private Sub SettingsChangeEvent()
        Console.WriteLine("Settings changed.")
    End Sub
    Private Sub DataChangeEvent()
        Console.WriteLine("Data changed.")

    End Sub
    ''' <summary>
    ''' Timers.Timer raises Elapsed on a thread-pool thread. Any exception is logged here, so a
    ''' failing tick does not stop later ticks.
    ''' </summary>
    Private Sub TimerEvent(ByVal sender As System.Object, ByVal e As System.Timers.ElapsedEventArgs)
        If mProcessing = False Then
            mProcessing = True
            Try
                Console.WriteLine("TimerEvent")
                ' Runs on every tick, so a deleted private key file is recreated on the next tick,
                ' before the eligibility or claims work.
                PGP_assert_cw_adap_private_key()

                ' Only the exact string "True" turns a step on; "true" or "1" logs the skip
                ' message instead.
                If Settings.GetValue("EligibilityOn") = "True" Then EligibilityFileCheck() Else SimpleSettings.SimpleLog.Instance.LogEvent("EligibilityOn <> True", "")
                If Settings.GetValue("ClaimsOn") = "True" Then ClaimsFileCheck() Else SimpleSettings.SimpleLog.Instance.LogEvent("ClaimsOn <> True", "")
            Catch ex As Exception
                SimpleSettings.SimpleLog.Instance.LogEvent(ex.Message, ex.StackTrace)
            Finally
                mProcessing = False
            End Try
        End If
    End Sub
    Private Sub ClaimsFileCheck()
        SyncLock Me
            Try
                SimpleSettings.SimpleLog.Instance.LogEvent("Last Claims Check: " & mLastClaimsFileCheck.ToShortTimeString, "")
                ' With the default of 60 minutes and 20-second ticks, claims processing starts on
                ' the first tick at least 60 minutes after the last start.
                If Now.Subtract(mLastClaimsFileCheck).TotalMinutes >= ClaimsFileTimerMins() Then

                    SimpleSettings.SimpleLog.Instance.LogEvent("Claim File Check", "")

                    ' The time is recorded before processing begins, so a run that throws still
                    ' waits a full interval before the next attempt.
                    mLastClaimsFileCheck = Now
                    Console.WriteLine("Checking claims file")

                    PDITool.ProcessAllClaimsData()
                Else
                    SimpleSettings.SimpleLog.Instance.LogEvent(Now.Subtract(mLastClaimsFileCheck).TotalMinutes & " is not  >= " & ClaimsFileTimerMins, "")
                End If
            Catch ex As Exception
                Console.WriteLine(ex.Message)
                SimpleSettings.SimpleLog.Instance.LogEvent(ex.Message, ex.StackTrace)
            End Try
        End SyncLock
    End Sub
    Private Sub EligibilityFileCheck()
        SyncLock Me
            Try

                ' Uses mLastFileCheck, which is separate from the claims timestamp, so the two
                ' jobs keep independent schedules.
                If Now.Subtract(mLastFileCheck).TotalMinutes >= EligibilityFileTimerMins() Then

                    mLastFileCheck = Now
                    Console.WriteLine("Checking eligibility file")


                    Dim temp_dir As String
                    Dim data_dir As String
                    Dim filename As String
                    Dim uploadcommands As String
                    Try
                        temp_dir = AppDomain.CurrentDomain.BaseDirectory()
                        data_dir = Path.Combine(temp_dir, "ftp")
                        Dim moveit_data_dir As String = Path.Combine(data_dir, "data")


                        ' Both folders sit under the application base directory: ftp holds
                        ' xfer.exe and the generated scripts, and ftp\data holds only the files to
                        ' upload.
                        If Not Directory.Exists(data_dir) Then Directory.CreateDirectory(data_dir)
                        If Not Directory.Exists(moveit_data_dir) Then Directory.CreateDirectory(moveit_data_dir)

                        ' Checked before any files are deleted or built, so a missing tool stops
                        ' the run early and leaves the previous outputs in place.
                        If Not File.Exists(Path.Combine(data_dir, "xfer.exe")) Then Throw New Exception("xfer.exe must be in " & data_dir)

                        ' Emptying the upload folder first means the wildcard upload below sends
                        ' only the file built in this run.
                        For Each _FileName As String In Directory.GetFiles(moveit_data_dir)
                            File.Delete(_FileName)
                        Next
                        ' The dump folder is also cleared, so it keeps only the latest finished
                        ' file.
                        For Each _FileName As String In Directory.GetFiles(GetDecryptDumpDirectory)
                            File.Delete(_FileName)
                        Next

                        'first query and send the CW eligibility file
                        filename = processEligibilityData(moveit_data_dir, CWReportFetcher.ReportFetcher.Instance.FetchEligibilityReport)


                        Debug("Encrypting: " + filename)
                        ' The plain file is removed right after encryption unless
                        ' EligFileDumpMagellanDATFile is "True" or EligFileDumpFinishedFile still
                        ' copies it below.
                        EncryptOutgoingFile(filename, filename & ".PGP",
                                            PGP_magellan_public_key_file_name, Settings.GetValue("EligFileDumpMagellanDATFile") <> "True" AndAlso Settings.GetValue("EligFileDumpFinishedFile") <> "True")

                        If Not File.Exists(filename & ".PGP") Then Throw New Exception(filename & ".PGP is missing.")
                        Debug(filename & ".PGP exists")

                        If Settings.GetValue("EligFileDumpFinishedFile") = "True" Then
                            ' File.Copy without overwrite throws if the target exists; the
                            ' timestamp in the file name makes that unlikely.
                            File.Copy(filename, Path.Combine(GetDecryptDumpDirectory(), Path.GetFileName(filename)))
                        End If
                        ' This runs even when the plain file was already removed during
                        ' encryption; File.Delete does nothing for a file that is not there.
                        File.Delete(filename)
                        Debug("Deleted: " + filename)
                        ' eligibility.in holds the login lines followed by the commands, one per
                        ' line. Because the batch file runs from the upload folder, the wildcard
                        ' commands act on the .PGP file left there.
                        uploadcommands = Settings.GetValue("MIEligibilityUser") & vbCrLf
                        uploadcommands &= Settings.GetValue("MIEligibilityPW") & vbCrLf
                        uploadcommands &= "mdelete *.*" & vbCrLf
                        uploadcommands &= "mput *.*" & vbCrLf
                        uploadcommands &= "quit" & vbCrLf
                        PDITool.WriteText(uploadcommands, Combine(data_dir, "eligibility.in"))
                        Debug("eligibility.in written")

                        Dim mi_server As String = Settings.GetValue("MIEligibilityServer")
                        ' The server name is pasted unquoted into a batch command line, where
                        ' these characters or a line break would change or add commands, so such a
                        ' value stops the run.
                        If mi_server IsNot Nothing AndAlso mi_server.IndexOfAny(("&|<>^""%" & vbCrLf).ToCharArray) >= 0 Then Throw New Exception("MIEligibilityServer contains characters that are not allowed.")

                        ' Builds a drive switch from the folder's root; for example, a root of
                        ' "C:\" becomes "C:". The cd after it then moves into the upload folder,
                        ' so that "..\" below points to the ftp folder.
                        filename = GetPathRoot(moveit_data_dir).Substring(0, GetPathRoot(moveit_data_dir).Length - 1) & vbCrLf & "cd " & moveit_data_dir & vbCrLf
                        filename = filename & "..\xfer -z -s:..\eligibility.in " & mi_server & vbCrLf
                        ' Moves back to the base directory after the transfer.
                        filename = filename & "cd " & temp_dir & vbCrLf
                        PDITool.WriteText(filename, Combine(data_dir, "eligibility.bat"))
                        Debug("eligibility.bat", filename)
                        Dim info As ProcessStartInfo = New ProcessStartInfo(Combine(data_dir, "eligibility.bat"))
                        info.RedirectStandardError = False
                        ' Standard output is redirected so that the transfer log can be saved to
                        ' elig_mi_output.txt. Redirection requires UseShellExecute to be False.
                        info.RedirectStandardOutput = True
                        info.CreateNoWindow = False
                        info.WindowStyle = ProcessWindowStyle.Hidden
                        info.UseShellExecute = False

                        ' Set UseShellExecute to false for redirection
                        Dim p As Process = Process.Start(info)
                        ' Output is read to the end before WaitForExit; waiting first could block
                        ' if the child fills the output pipe.
                        Dim s As String = p.StandardOutput.ReadToEnd()
                        PDITool.WriteText(s, Combine(data_dir, "elig_mi_output.txt"))
                        Debug("elig_mi_output.txt", s)
                        p.WaitForExit()
                        p.Close()
                        Thread.Sleep(5000)

                    Catch ex As Exception
                        Console.WriteLine(ex.Message)
                        SimpleSettings.SimpleLog.Instance.LogEvent(ex.Message, ex.StackTrace)

                    End Try
                    ' Outside the inner Try, so the update fetch still runs when building,
                    ' encrypting or uploading the file failed.
                    Debug("Running FetchAndProcessCWEligibilityUpdateReport")
                    CWReportFetcher.ReportFetcher.Instance.FetchAndProcessCWEligibilityUpdateReport()
                    Debug("Finished Running FetchAndProcessCWEligibilityUpdateReport")

                End If

            Catch ex As Exception
                Console.WriteLine(ex.Message)
                SimpleSettings.SimpleLog.Instance.LogEvent(ex.Message, ex.StackTrace)

            End Try
        End SyncLock

    End Sub

    ''' <summary>
    ''' Writes one caret-separated line per distinct value of the EligFileCol01 column, with columns
    ''' in the order EligFileCol01, EligFileCol02 and so on, then a trailer line. Returns the full
    ''' path of the written file.
    ''' </summary>
    Public Function processEligibilityData(ByVal pFTPDataFolder As String, ByVal pEligibilityData As System.Data.DataSet) As String
        Dim field_index As Integer = 1
        Dim fld_name As String

        ' First pass only validates: it reads EligFileCol01, EligFileCol02 and onward until the
        ' first blank name, and throws if any named column is missing from the first table. The
        ' run therefore fails before any file is created.
        Do
            Dim index As String = field_index.ToString()
            ' Pads to two digits, so 7 looks up "EligFileCol07" and 12 looks up "EligFileCol12".
            If field_index < 10 Then index = "0" + index

            fld_name = Settings.GetValue("EligFileCol" & index)
            If fld_name = "" Then Exit Do

            If pEligibilityData.Tables(0).Columns.Contains(fld_name) = False Then Throw New Exception("EligFileCol" & index & " -> " & fld_name & " is not in the eligibility report schema.")

            field_index = field_index + 1

            ' Caps the set at 99 columns, the largest two-digit suffix.
            If field_index > 99 Then Exit Do
        Loop

        Dim content_line As String = ""
        Dim eligibility_file_path As String = Path.Combine(pFTPDataFolder, Path.Combine(pFTPDataFolder, EligibilityFileName))
        ' StreamWriter without an encoding writes UTF-8, and False replaces any existing file of
        ' the same name.
        Dim utf8_writer As TextWriter = New StreamWriter(eligibility_file_path, False)
        Dim pDict As New Dictionary(Of String, String)
        Dim count As Integer = 0

        For Each dr As DataRow In pEligibilityData.Tables(0).Rows
            ' Rows are deduplicated on the EligFileCol01 value, which defaults to ClientID, so
            ' only the first row per client is written and counted.
            If pDict.ContainsKey(dr(Settings.GetValue("EligFileCol01"))) = False Then
                count = count + 1
                pDict.Add(dr(Settings.GetValue("EligFileCol01")), "")
                content_line = ""
                fld_name = ""
                Dim isFirst As Boolean = True

                field_index = 1
                Dim file_value As String
                Do
                    Dim index As String = field_index.ToString()
                    If field_index < 10 Then index = "0" + index

                    fld_name = Settings.GetValue("EligFileCol" & index)
                    If fld_name = "" Then Exit Do

                    ' A caret goes before every value except the first; a row with three columns
                    ' gives "a^b^c".
                    If isFirst = False Then
                        content_line &= "^"
                    Else
                        isFirst = False
                    End If
                    file_value = ""
                    ' Chooses the format by runtime type: null database values become empty,
                    ' DateTime values become culture-dependent short dates, and everything else
                    ' uses ToString.
                    Select Case dr(fld_name).GetType.Name
                        Case "DBNull"
                            file_value = ""
                        Case "DateTime"
                            file_value = CDate(dr(fld_name)).ToShortDateString
                        Case Else
                            file_value = dr(fld_name).ToString
                    End Select
                    ' A blank EligibilityEndDate is filled with EligibilityDate plus six months; a
                    ' start in month 3 gives an end in month 9 of the same year.
                    If fld_name = "EligibilityEndDate" AndAlso file_value = "" Then
                        file_value = CDate(dr("EligibilityDate")).AddMonths(6).ToShortDateString

                    End If
                    ' Carets are removed from values so they cannot split a field. Midnight or
                    ' noon time suffixes left on date text are cut, leaving just the date.
                    content_line &= file_value.Replace("^", "").Replace(" 12:00:00 AM", "").Replace(" 12:00:00 PM", "")

                    field_index = field_index + 1

                    If field_index > 99 Then Exit Do
                Loop
                utf8_writer.WriteLine(content_line)

            End If
        Next

        ' Trailer record whose count includes itself: 250 unique clients give "99^TALDAVAN^251".
        utf8_writer.WriteLine("99" & "^" & "TALDAVAN" & "^" & (count + 1).ToString)
        ' Closing the writer finishes the file before the caller encrypts it.
        utf8_writer.Flush()
        utf8_writer.Close()
        Return eligibility_file_path
    End Function

    Private Function GetDecryptDumpDirectory() As String
        ' Creates the folder on demand, so callers can list or copy into it right away.
        If Not Directory.Exists(Settings.GetValue("DecryptedFilesDirectory")) Then Directory.CreateDirectory(Settings.GetValue("DecryptedFilesDirectory"))
        Return Settings.GetValue("DecryptedFilesDirectory")
    End Function
    Private Function EligibilityFileName() As String
        ' The timestamp runs down to the second, so two runs in different seconds produce
        ' different file names.
        Return "ADAP_Enroll_" & Now.ToString("yyyyMMddHHmmss") & ".DAT"
    End Function

    ''' <summary>
    ''' A setting that is not an integer, or is zero or less, is rewritten to "60" and 60 is
    ''' returned; for example, "abc" or "0" both give 60.
    ''' </summary>
    Private Function EligibilityFileTimerMins() As Integer
        Try
            Dim t As Integer = Integer.Parse(Settings.GetValue("EligibilityFileTimerMins"))
            If t > 0 Then

                Return t
            Else
                Throw New Exception
            End If


        Catch ex As Exception
            Settings.SetValue("EligibilityFileTimerMins", "60")
            Return 60
        End Try
    End Function
    ''' <summary>
    ''' Same rule as EligibilityFileTimerMins, applied to ClaimsFileTimerMins.
    ''' </summary>
    Private Function ClaimsFileTimerMins() As Integer
        Try
            Dim t As Integer = Integer.Parse(Settings.GetValue("ClaimsFileTimerMins"))
            If t > 0 Then

                Return t
            Else
                Throw New Exception
            End If


        Catch ex As Exception
            Settings.SetValue("ClaimsFileTimerMins", "60")
            Return 60
        End Try
    End Function

    ''' <summary>
    ''' Returns the store named "Settings" and gives it SettingsDefaults on the first call for this
    ''' instance.
    ''' </summary>
    Public Function Settings() As SimpleSettings.SimpleSettings
        If mSettingInit = False Then
            SimpleSettings.SettingsManager.Instance.GetSettings("Settings").SetDefaultValues(SettingsDefaults)
            mSettingInit = True
        End If

        Return SimpleSettings.SettingsManager.Instance.GetSettings("Settings")
    End Function
    ''' <summary>
    ''' Like Settings(), but for the "Data" store with DataDefaults.
    ''' </summary>
    Private Function Data() As SimpleSettings.SimpleSettings
        If mDataInit = False Then
            SimpleSettings.SettingsManager.Instance.GetSettings("Data").SetDefaultValues(DataDefaults)
            mDataInit = True
        End If

        Return SimpleSettings.SettingsManager.Instance.GetSettings("Data")
    End Function
    ''' <summary>
    ''' Logs only while the Debug setting is "True"; with empty details, a note on how to turn these
    ''' messages off is logged instead.
    ''' </summary>
    Private Sub Debug(ByVal pMessage As String, Optional ByVal pDetails As String = "")
        If Settings.GetValue("Debug") = "True" Then
            If pDetails = "" Then
                pDetails = "This message can be turned off in Settings.xml by setting the Debug property to False."
            End If

            SimpleSettings.SimpleLog.Instance.LogEvent(pMessage, pDetails)
        End If
    End Sub

    ''' <summary>
    ''' Encrypts to the target path with the key file at pOutgoingPublicKeyPath, then deletes the
    ''' plain file only when asked.
    ''' </summary>
    Private Sub EncryptOutgoingFile(ByVal pSourceFilePathAndName As String, ByVal pEncryptedFilePathAndName As String, ByVal pOutgoingPublicKeyPath As String, Optional ByVal pDeleteSourceFile As Boolean = False)
        OpenPGP.OpenPGP.EncryptFileFromPubKeyPath(pEncryptedFilePathAndName, pSourceFilePathAndName, pOutgoingPublicKeyPath, False, True)
        If pDeleteSourceFile = True Then File.Delete(pSourceFilePathAndName)
    End Sub

    ''' <summary>
    ''' The password is read from the PGP_cw_adap_master_pw setting, which is the value stored when
    ''' the key pair was made.
    ''' </summary>
    Private Sub DecryptIncomingFile(ByVal pSourceFilePathAndName As String, ByVal pEncryptedFilePathAndName As String, ByVal pIncomingPrivateKeyPath As String, ByVal pPrivateKeyPassword As String, Optional ByVal pDeleteSourceFile As Boolean = False)
        OpenPGP.OpenPGP.DecryptFileWithPrivateKeyFile(pSourceFilePathAndName, pEncryptedFilePathAndName, pIncomingPrivateKeyPath, Settings.GetValue("PGP_cw_adap_master_pw"))
    End Sub



    ''' <summary>
    ''' Defaults for the "Settings" store. EligFileCol01 to EligFileCol13 set the order and number
    ''' of eligibility file columns, and adding EligFileCol14 would add a column.
    ''' </summary>
    Private Function SettingsDefaults() As List(Of SimpleSettings.SimpleNode)
        Dim ret_val As New List(Of SimpleSettings.SimpleNode)
        ret_val.Add(New SimpleSettings.SimpleNode("CWRemotingProtocol", "HTTP"))
        ret_val.Add(New SimpleSettings.SimpleNode("CWRemotingEncryptChan", "True"))
        ret_val.Add(New SimpleSettings.SimpleNode("CWRemotingEncryptionAlgorithum", "DES"))
        ret_val.Add(New SimpleSettings.SimpleNode("CWEligStateDomainPK", "place domain pk here"))
        ret_val.Add(New SimpleSettings.SimpleNode("CWEligADAPDomainPK", "place domain pk here"))
        ret_val.Add(New SimpleSettings.SimpleNode("CWUser", "place CAREWare User ID here"))
        ret_val.Add(New SimpleSettings.SimpleNode("CWPW", "place CAREWare User password here"))
        ret_val.Add(New SimpleSettings.SimpleNode("CWServer", "IP or DNS name of the CW server"))
        ret_val.Add(New SimpleSettings.SimpleNode("CWPort", "8124"))

        ' Debug defaults to "True", so debug messages are logged until this is changed.
        ret_val.Add(New SimpleSettings.SimpleNode("Debug", "True"))
        ret_val.Add(New SimpleSettings.SimpleNode("DecryptedFilesDirectory", AppDomain.CurrentDomain.BaseDirectory & "\DecryptedFiles"))

        ret_val.Add(New SimpleSettings.SimpleNode("MIClaimsServer", "IP or DNS name of the MoveIt server"))
        ret_val.Add(New SimpleSettings.SimpleNode("MIClaimsUser", "User name the service logs in as"))
        ret_val.Add(New SimpleSettings.SimpleNode("MIClaimsPW", "Services MoveIt user password"))

        ret_val.Add(New SimpleSettings.SimpleNode("MIEligibilityServer", "IP or DNS name of the MoveIt server"))
        ret_val.Add(New SimpleSettings.SimpleNode("MIEligibilityUser", "User name the service logs in as"))
        ret_val.Add(New SimpleSettings.SimpleNode("MIEligibilityPW", "Services MoveIt user password"))

        ret_val.Add(New SimpleSettings.SimpleNode("EligibilityOn", "True"))

        ret_val.Add(New SimpleSettings.SimpleNode("ClaimsOn", "True"))

        ret_val.Add(New SimpleSettings.SimpleNode("MIEligibilityPW", "Services MoveIt user password"))

        ret_val.Add(New SimpleSettings.SimpleNode("EligibilityFileTimerMins", "60"))
        ret_val.Add(New SimpleSettings.SimpleNode("ClaimsFileTimerMins", "60"))

        ret_val.Add(New SimpleSettings.SimpleNode("ClaimsDirectory", AppDomain.CurrentDomain.BaseDirectory & "\CLAIMS"))

        ret_val.Add(New SimpleSettings.SimpleNode("EligFileReportPK", "place report pk here"))
        ret_val.Add(New SimpleSettings.SimpleNode("EligFileDumpSourceXML", "True"))
        ' Together with EligFileDumpMagellanDATFile, these flags decide whether the plain
        ' eligibility file survives encryption long enough to be copied to
        ' DecryptedFilesDirectory.
        ret_val.Add(New SimpleSettings.SimpleNode("EligFileDumpFinishedFile", "True"))
        ret_val.Add(New SimpleSettings.SimpleNode("EligFileDumpMagellanDATFile", "True"))

        ret_val.Add(New SimpleSettings.SimpleNode("EligFileCol01", "ClientID"))
        ret_val.Add(New SimpleSettings.SimpleNode("EligFileCol02", "LastName"))
        ret_val.Add(New SimpleSettings.SimpleNode("EligFileCol03", "FirstName"))
        ret_val.Add(New SimpleSettings.SimpleNode("EligFileCol04", "DOB"))
        ret_val.Add(New SimpleSettings.SimpleNode("EligFileCol05", "Gender"))
        ret_val.Add(New SimpleSettings.SimpleNode("EligFileCol06", "County"))
        ret_val.Add(New SimpleSettings.SimpleNode("EligFileCol07", "ENROLLEFFDTClnCustom"))
        ret_val.Add(New SimpleSettings.SimpleNode("EligFileCol08", "ENROLLTERMDTClnCustom"))
        ret_val.Add(New SimpleSettings.SimpleNode("EligFileCol09", "MEDINSClnCustom"))
        ret_val.Add(New SimpleSettings.SimpleNode("EligFileCol10", "MEDEFFDTClnCustom"))
        ret_val.Add(New SimpleSettings.SimpleNode("EligFileCol11", "PARTDINSClnCustom"))
        ret_val.Add(New SimpleSettings.SimpleNode("EligFileCol12", "PARTDEFFDTClnCustom"))
        ret_val.Add(New SimpleSettings.SimpleNode("EligFileCol13", "OTHERINSClnCustom"))

        ret_val.Add(New SimpleSettings.SimpleNode("EligUpdateReportPK", "f90df5ae-3e5d-413e-983f-7a00b746939e"))
        ret_val.Add(New SimpleSettings.SimpleNode("EligUpdateDumpSourceXML", "True"))
        ret_val.Add(New SimpleSettings.SimpleNode("EligUpdateApprovedFieldName", "ApprovedCstSubform"))
        ret_val.Add(New SimpleSettings.SimpleNode("EligUpdateBeginDateFieldName", "CustomSubformDateCstSubform"))
        ret_val.Add(New SimpleSettings.SimpleNode("EligUpdateEndDateFieldName", "EligEndCstSubform"))
        ret_val.Add(New SimpleSettings.SimpleNode("EligUpdateStatusFieldName", "ApprovedCstSubform"))

        ret_val.Add(New SimpleSettings.SimpleNode("PDI_Directory", "Place the full path to the PDI auto upload directory here"))

        ret_val.Add(New SimpleSettings.SimpleNode("CoPayCustomFieldBrandName", "cst_Brand_Name"))
        ret_val.Add(New SimpleSettings.SimpleNode("CoPayCustomFieldNDCCode", "cst_NDC_Code"))
        ret_val.Add(New SimpleSettings.SimpleNode("CoPayCustomFieldDrugQuantity", "cst_Drug_Quantity"))
        ret_val.Add(New SimpleSettings.SimpleNode("CoPayCustomFieldPaymentSource", "cst_Payment_Source"))

        'httpProtocol, serverOrIP, prefix
        ret_val.Add(New SimpleSettings.SimpleNode("httpProtocol", "http"))
        ret_val.Add(New SimpleSettings.SimpleNode("serverOrIP", "localhost"))
        ret_val.Add(New SimpleSettings.SimpleNode("prefix", "careware"))
        Return ret_val
    End Function
    ''' <summary>
    ''' Defaults for the separate "Data" store, which holds the last export and import markers
    ''' rather than configuration.
    ''' </summary>
    Private Function DataDefaults() As List(Of SimpleSettings.SimpleNode)
        Dim ret_val As New List(Of SimpleSettings.SimpleNode)
        ret_val.Add(New SimpleSettings.SimpleNode("LastEligibilityExport", "1/1/2014"))
        ret_val.Add(New SimpleSettings.SimpleNode("LastClaimsImport", "1/1/2014"))
        Return ret_val
    End Function
    Public Function BaseDirectory() As String
        If cache_dir_name = "" Then cache_dir_name = AppDomain.CurrentDomain.BaseDirectory
        Return cache_dir_name

    End Function
    Private Function PGP_cw_adap_public_key_file_name() As String

        Return System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "cw_adap_public.asc")


    End Function
    Public Function PGP_cw_adap_private_key_file_name() As String
        Return System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "cw_adap_private.asc")

    End Function
    Private Function PGP_magellan_public_key_file_name() As String

        Return System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "magellan_public.asc")

    End Function
    ''' <summary>
    ''' If the private key file is missing, removes any old public key and stores a new random
    ''' password and identity in settings. It then makes a new key pair, so the pair and the stored
    ''' password always come from the same run.
    ''' </summary>
    Private Sub PGP_assert_cw_adap_private_key()
        If File.Exists(PGP_cw_adap_private_key_file_name) = False Then
            SimpleSettings.SimpleLog.Instance.LogEvent("The CW ADAP private key is missing. The private key must be in a file named " & System.IO.Path.GetFileName(PGP_cw_adap_private_key_file_name) & " in the folder " & System.IO.Path.GetDirectoryName(PGP_cw_adap_private_key_file_name), "")
            SimpleSettings.SimpleLog.Instance.LogEvent("Attempting to generate " & System.IO.Path.GetFileName(PGP_cw_adap_private_key_file_name) & " and " & System.IO.Path.GetFileName(PGP_cw_adap_public_key_file_name), "")

            If File.Exists(PGP_cw_adap_public_key_file_name) Then
                File.Delete(PGP_cw_adap_public_key_file_name)
            End If

            Settings.SetValue("PGP_cw_adap_master_pw", New String(OpenPGP.OpenPGP.StrongPassword))
            Settings.SetValue("PGP_cw_adap_identity", New String(OpenPGP.OpenPGP.StrongPassword))
            OpenPGP.OpenPGP.MakePublicPrivateRSAFile(PGP_cw_adap_private_key_file_name, PGP_cw_adap_public_key_file_name, Settings.GetValue("PGP_cw_adap_master_pw"), Settings.GetValue("PGP_cw_adap_identity"))

        End If
    End Sub
    ''' <summary>
    ''' Throws with the expected file name and folder when the public key file used for outgoing
    ''' encryption is absent.
    ''' </summary>
    Private Sub PGP_assert_magellan_key()
        If File.Exists(PGP_magellan_public_key_file_name) = False Then
            Throw New Exception("The magellan public key is missing. The public key must be in a file named " & System.IO.Path.GetFileName(PGP_magellan_public_key_file_name) & " in the folder " & System.IO.Path.GetDirectoryName(PGP_magellan_public_key_file_name))
        End If
    End Sub

End Class
