Imports System.IO.Compression
Imports System.Reflection
Imports CWADAPCore
Imports PGP = OpenPGP.OpenPGP

''' <summary>
''' Each test reaches the core's private fields and methods by name through reflection. The core is
''' one shared instance, so any setting a test changes stays set for the tests that run after it.
''' That is why the key-pair test turns EligibilityOn and ClaimsOn back on in a Finally.
''' </summary>
Public Class CWADAPCoreTests
    Implements IDisposable

    ''' <summary>
    ''' The assertions expect the service to use this folder for Settings.xml, Data.xml, the key
    ''' files and the ftp folder.
    ''' </summary>
    Private Shared ReadOnly Base As String = AppDomain.CurrentDomain.BaseDirectory
    ''' <summary>
    ''' Without NonPublic, GetField("mTimer") and GetMethod("TimerEvent") would return Nothing, and
    ''' the GetValue or Invoke that follows would fail with a NullReferenceException. Static and
    ''' Instance together let Run reach both the shared PDITool methods and the core's instance
    ''' methods.
    ''' </summary>
    Private Const Flags As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Static Or BindingFlags.Instance
    ''' <summary>
    ''' Only UseStandIn sets this, so it stays Nothing in tests that never call it; Dispose checks
    ''' for that.
    ''' </summary>
    Private standIn As StandIn

    ''' <summary>The service's core with its timer stopped, so a test drives each step itself.</summary>
    Private Shared Function Core() As CWADAPCore.CWADAPCore
        Dim c As CWADAPCore.CWADAPCore = CWADAPCore.CWADAPCore.Instance()
        ' Stopping the private timer on every call keeps a tick from running a step while the test
        ' is running the same step. Stop on a timer that is already stopped does nothing, so
        ' Core() can be called as often as needed.
        DirectCast(GetType(CWADAPCore.CWADAPCore).GetField("mTimer", Flags).GetValue(c), Timers.Timer).Stop()
        Return c
    End Function

    Private Shared Function Run(t As Type, target As Object, name As String, ParamArray args As Object()) As Object
        ' Invoke wraps whatever the called method throws in a TargetInvocationException. That is
        ' why tests that expect a failure use Assert.ThrowsAny rather than Assert.Throws with the
        ' inner type. Shared methods take Nothing as the target.
        Return t.GetMethod(name, Flags).Invoke(target, args)
    End Function

    Private Shared Function Settings() As SimpleSettings.SimpleSettings
        ' This goes through Core(), so every settings read or write also stops the timer again.
        Return Core().Settings()
    End Function

    ''' <summary>Points the service at a fresh stand-in.</summary>
    Private Sub UseStandIn()
        ' The port written below comes from this StandIn, so the core's requests go to it. Dispose
        ' closes it when the test ends.
        standIn = New StandIn()
        For Each kv In {({"serverOrIP", "localhost"}), ({"CWPort", standIn.Port.ToString()}), ({"prefix", "careware"}), ({"httpProtocol", "http"}),
                        ({"CWUser", "DEMOUSER"}), ({"CWPW", "<password>"}), ({"CWEligADAPDomainPK", "FFFFFFFF-0000-0000-0000-000000000002"}),
                        ({"EligFileReportPK", "E11F11E0-0000-4000-8000-000000000001"}), ({"DecryptedFilesDirectory", TestDirs.Make("decrypted")})}
            ' Each kv is a two-item String array holding the key and then the value. The values go
            ' into the shared settings and stay there after the test.
            Settings().SetValue(kv(0), kv(1))
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If standIn IsNot Nothing Then standIn.Dispose()
    End Sub

    <Fact>
    Public Sub Start_WritesSettingsAndLog_AndTheFirstTickMakesTheKeyPair()
        ' Calling Core() makes sure the instance exists before its settings, data and log files
        ' are read.
        Core()
        Assert.Contains("EligFileCol13", File.ReadAllText(Path.Combine(Base, "Settings.xml")))
        Assert.Contains("LastEligibilityExport", File.ReadAllText(Path.Combine(Base, "Data.xml")))
        Assert.Contains("Service started.", File.ReadAllText(SimpleSettings.SimpleLog.Instance.LogPath()))

        Dim priv As String = Path.Combine(Base, "cw_adap_private.asc"), pub As String = Path.Combine(Base, "cw_adap_public.asc")
        ' File.Delete does not throw for a missing file, so this works whether or not an earlier
        ' run left keys behind. With both files gone, the tick has to create the pair itself.
        File.Delete(priv)
        File.Delete(pub)
        ' Both switches are off for the tick. The Finally turns them back on even if the tick
        ' throws, because later tests share these settings.
        Settings().SetValue("EligibilityOn", "False")
        Settings().SetValue("ClaimsOn", "False")
        Try
            ' The ParamArray receives two Nothing elements, so TimerEvent is invoked with a
            ' two-item argument array.
            Run(GetType(CWADAPCore.CWADAPCore), Core(), "TimerEvent", Nothing, Nothing)
        Finally
            Settings().SetValue("EligibilityOn", "True")
            Settings().SetValue("ClaimsOn", "True")
        End Try
        ' This round trip proves the new files are one key pair: a file encrypted with the new
        ' public key must decrypt with the new private key and the master password taken from the
        ' settings.
        Dim plain As String = Path.Combine(TestDirs.Make("key"), "p.txt")
        File.WriteAllText(plain, "key check")
        PGP.EncryptFileFromPubKeyPath(plain & ".pgp", plain, pub)
        PGP.DecryptFileWithPrivateKeyFile(plain & ".pgp", plain & ".out", priv, Settings().GetValue("PGP_cw_adap_master_pw").ToCharArray())
        Assert.Equal("key check", File.ReadAllText(plain & ".out"))
    End Sub

    <Fact>
    Public Sub Eligibility_WritesTheEncryptedDat_ThenProcessesTheUpdateReport()
        UseStandIn()
        ' An empty xfer.exe goes in the ftp folder; the batch file checked at the end refers to it
        ' as ..\xfer.
        Directory.CreateDirectory(Path.Combine(Base, "ftp"))
        File.WriteAllText(Path.Combine(Base, "ftp", "xfer.exe"), "")
        Dim magellanPrivate As String = Path.Combine(TestDirs.Make("magellan"), "private.asc")
        ' The public half goes into Base for the core to encrypt with. The private half stays in a
        ' test folder, with password "mpw", so the test can decrypt the uploaded file.
        PGP.MakePublicPrivateRSAFile(magellanPrivate, Path.Combine(Base, "magellan_public.asc"), "mpw", "magellan")
        ' An old LastEligibilityExport is set here; the test checks at the end that the run
        ' replaced it.
        SimpleSettings.SettingsManager.Instance.GetSettings("Data").SetValue("LastEligibilityExport", "1/1/2014")
        ' Resets the core's private mLastFileCheck to Date.MinValue before the check is invoked
        ' directly.
        GetType(CWADAPCore.CWADAPCore).GetField("mLastFileCheck", Flags).SetValue(Core(), Date.MinValue)
        ' Encryption keeps the plain file all the same, for the finished-file copy.
        Settings().SetValue("EligFileDumpMagellanDATFile", "False")

        Run(GetType(CWADAPCore.CWADAPCore), Core(), "EligibilityFileCheck")

        ' Single() fails on zero or several matches. It relies on UseStandIn having pointed
        ' DecryptedFilesDirectory at a fresh folder.
        Dim dumped As String = Directory.GetFiles(Settings().GetValue("DecryptedFilesDirectory"), "ADAP_Enroll_*.DAT").Single()
        Dim lines As String() = File.ReadAllLines(dumped)
        ' Fields are caret-separated in the report's column order, and empty values leave adjacent
        ' carets. The trailer count, 3, equals the file's line count with the trailer included;
        ' the same holds in the processEligibilityData test.
        Assert.Equal({"JS0001^Sample^Jane^1980-05-01^Female^Hughes^2024-01-01^^No^^Yes^2024-02-01^None",
                      "JD0002^Doughnutman^John^1975-11-23^Male^Minnehaha^2023-07-01^2025-06-30^Yes^2023-07-01^No^^Employer",
                      "99^TALDAVAN^3"}, lines)
        Dim data As String = Path.Combine(Base, "ftp", "data")
        ' Exactly one .PGP file and no .DAT file are in ftp\data, so only the encrypted copy is
        ' left there for upload. The plain file survives only in the decrypted folder.
        Dim encrypted As String = Directory.GetFiles(data, "*.PGP").Single()
        Assert.Empty(Directory.GetFiles(data, "*.DAT"))
        PGP.DecryptFileWithPrivateKeyFile(encrypted, encrypted & ".out", magellanPrivate, "mpw".ToCharArray())
        Assert.Equal(File.ReadAllText(dumped), File.ReadAllText(encrypted & ".out"))
        ' Index 2 is the third line of the transfer script.
        Assert.StartsWith("mdelete *.*", File.ReadAllLines(Path.Combine(Base, "ftp", "eligibility.in"))(2))
        Assert.Contains("..\xfer -z -s:..\eligibility.in", File.ReadAllText(Path.Combine(Base, "ftp", "eligibility.bat")))

        Dim log As String = File.ReadAllText(SimpleSettings.SimpleLog.Instance.LogPath())
        ' A tab separates the client ID from the update details in the log line.
        Assert.Contains("Eligibility update for client JS0001" & vbTab & "approved: Yes; status: Yes; begin: 2025-06-01; end: 2026-06-01", log)
        Assert.NotEqual("1/1/2014", SimpleSettings.SettingsManager.Instance.GetSettings("Data").GetValue("LastEligibilityExport"))
        Assert.Single(Directory.GetFiles(Settings().GetValue("DecryptedFilesDirectory"), "EligibilityUpdateReport_*.xml"))
    End Sub

    ''' <summary>A claims extract line with the fields the service reads at their columns.</summary>
    Private Shared Function ClaimLine(clientId As String, coPay As String, ndc As String, serviceDate As String, quantity As String,
                                      paid As String, fund As String, transaction As String, dme As String, days As String, fee As String) As String
        ' Builds a 470-character fixed-width line. Each field is copied at its zero-based start
        ' column and takes as many columns as its text is long. For example, an 11-digit ndc at 22
        ' fills columns 22 to 32, and an 8-digit fee at 462 ends at 469, the last column. A field
        ' that runs past column 469 makes CopyTo throw.
        Dim line As Char() = New String(" "c, 470).ToCharArray()
        ' The pairs mix String and Integer, so each f is an Object array and its items need CStr
        ' and CInt. Column 59 gets "Brand " followed by the NDC.
        For Each f In {({clientId, 0}), ({coPay, 20}), ({ndc, 22}), ({serviceDate, 41}), ({quantity, 49}), ({"Brand " & ndc, 59}), ({paid, 109}),
                       ({fund, 117}), ({transaction, 244}), ({dme, 246}), ({days, 459}), ({fee, 462})}
            CStr(f(0)).CopyTo(0, line, CInt(f(1)), CStr(f(0)).Length)
        Next
        Return New String(line)
    End Function

    <Fact>
    Public Sub Claims_AfterTheDownload_SheetThenPdiZip_AndAFailureGivesAnErrorFile()
        UseStandIn()
        Dim claims As String = TestDirs.Make("claims"), pdi As String = TestDirs.Make("pdi")
        Settings().SetValue("ClaimsDirectory", claims)
        Settings().SetValue("PDI_Directory", pdi)
        Dim data As String = Path.Combine(Base, "ftp", "data")
        Directory.CreateDirectory(data)
        ' The batch name is used for the batch's folder, for the stems of the files inside it and
        ' for the zip name.
        Dim batch As String = "ADAP_CLMXTRCT_202512150101"
        File.WriteAllLines(Path.Combine(data, batch & ".DAT"), {
            ClaimLine("JS0001", "01", "00001111111", "20251201", "0000050000", "00011000", "F1", "B1", "N", "030", "00001000"),
            ClaimLine("JD0002", "02", "00002222222", "20251202", "0000030000", "00003000", "F1", "B1", "N", "030", "00000000")})
        ' Short names are filed too (an extract into a folder of its whole name), not lost.
        For Each shortName As String In {"ADAP_clmxtrct_1.DAT", "x.DAT", "a_Accounting.txt"}
            File.WriteAllText(Path.Combine(data, shortName), "")
        Next
        Dim pdiTool As Type = GetType(PDITool)
        ' Moves the extracts from ftp\data into per-batch folders under ClaimsDirectory. The short
        ' extract lands in a folder named after its whole file name in upper case.
        Run(pdiTool, Nothing, "MoveAndProcessDataFiles")
        Assert.True(File.Exists(Path.Combine(claims, "ADAP_CLMXTRCT_1.DAT", "ADAP_clmxtrct_1.DAT")))
        ' The upload of the sheet and the notice is the Windows-only step that fails here.
        Assert.ThrowsAny(Of Exception)(Sub() Run(pdiTool, Nothing, "CycleThroughClaims"))
        ' ClaimsDirectory\batch\batch is the stem of every file written for this batch.
        Dim root As String = Path.Combine(claims, batch, batch)
        ' The sheet has one line per category, in the form fund_DME_flag_ADAP Primary or
        ' Secondary, then the total, then an empty account column. JS0001 (coPay 01, paid
        ' 00011000) gives Primary 110.00, and JD0002 (coPay 02, paid 00003000) gives Secondary
        ' 30.00, so paid is read in cents.
        Assert.Equal({"F1_DME_N_ADAP Primary,110.00,", "F1_DME_N_ADAP Secondary,30.00,"}, File.ReadAllLines(root & "_Accounting.txt"))
        Assert.Contains("Waiting for accounting information.", File.ReadAllText(root & "_Error.txt"))

        ' The filled-in sheet, with account codes in the third column, is dropped into ftp\data
        ' under the batch stem. MoveAndProcessDataFiles must run before CycleThroughClaims so the
        ' sheet is filed next to the batch.
        File.WriteAllLines(Path.Combine(data, batch & "_Accounting.txt"), {"F1_DME_N_ADAP Primary,110.00,ACC1", "F1_DME_N_ADAP Secondary,30.00,ACC2"})
        Run(pdiTool, Nothing, "MoveAndProcessDataFiles")
        Run(pdiTool, Nothing, "CycleThroughClaims")
        Assert.True(File.Exists(root & "_PDI_Success.txt"))
        Using zip As ZipArchive = ZipFile.OpenRead(Path.Combine(pdi, batch & "_PDI.zip"))
            ' Reads the text of one zip entry; for a missing entry GetEntry returns Nothing and
            ' the call fails.
            Dim csv = Function(name As String) New StreamReader(zip.GetEntry(name).Open()).ReadToEnd()
            Assert.Contains("JS0001,JS0001,Sample,Jane", csv("exp_client.csv"))
            Dim drug As String = csv("exp_drug_payment.csv")
            Assert.Contains(",00001111111,", drug)
            ' ACC1, which the sheet gives to the Primary category, appears in the drug payment
            ' export.
            Assert.Contains(",ACC1,ADAP,30,", drug)
            Assert.Contains(",ACC2,", csv("exp_service.csv"))
        End Using

        ' A second batch whose zip can't reach PDI_Directory gets a PDI error file.
        Dim batch2 As String = "ADAP_CLMXTRCT_202512150202"
        Settings().SetValue("PDI_Directory", Path.Combine(pdi, "missing"))
        ' The order matches the first batch: the extract, a move, then the accounting sheet and a
        ' second move.
        File.WriteAllLines(Path.Combine(data, batch2 & ".DAT"), {ClaimLine("JS0001", "01", "00001111111", "20251203", "0000010000", "00002000", "F1", "B1", "N", "010", "00000000")})
        Run(pdiTool, Nothing, "MoveAndProcessDataFiles")
        File.WriteAllLines(Path.Combine(data, batch2 & "_Accounting.txt"), {"F1_DME_N_ADAP Primary,20.00,ACC1"})
        Run(pdiTool, Nothing, "MoveAndProcessDataFiles")
        Assert.ThrowsAny(Of Exception)(Sub() Run(pdiTool, Nothing, "CycleThroughClaims"))
        Assert.True(File.Exists(Path.Combine(claims, batch2, batch2 & "_PDI_Error.txt")))

        ' The next run, with an old zip of that batch in PDI_Directory, sends it.
        Settings().SetValue("PDI_Directory", pdi)
        ' This is plain text, not a zip. The successful OpenRead below shows the run replaced it
        ' with a real archive.
        File.WriteAllText(Path.Combine(pdi, batch2 & "_PDI.zip"), "old")
        Run(pdiTool, Nothing, "CycleThroughClaims")
        Assert.True(File.Exists(Path.Combine(claims, batch2, batch2 & "_PDI_Success.txt")))
        Using zip As ZipArchive = ZipFile.OpenRead(Path.Combine(pdi, batch2 & "_PDI.zip"))
            Assert.NotNull(zip.GetEntry("exp_client.csv"))
        End Using
    End Sub

    Private Shared Function EligibilityTable(ParamArray rows As String()()) As DataSet
        ' Builds one table of text columns in the order of the DAT fields. With no rows it holds
        ' only the schema, which the missing-column check uses.
        Dim t As New DataTable
        For Each c As String In {"ClientID", "LastName", "FirstName", "DOB", "Gender", "County", "ENROLLEFFDTClnCustom", "ENROLLTERMDTClnCustom",
                                 "MEDINSClnCustom", "MEDEFFDTClnCustom", "PARTDINSClnCustom", "PARTDEFFDTClnCustom", "OTHERINSClnCustom"}
            t.Columns.Add(c)
        Next
        For Each r As String() In rows
            t.Rows.Add(r)
        Next
        Dim ds As New DataSet
        ds.Tables.Add(t)
        Return ds
    End Function

    <Fact>
    Public Sub ProcessEligibilityData_DropsRepeatedClients_StripsCarets_AndCountsTheTrailer()
        Dim dir As String = TestDirs.Make("elig")
        Dim file As String = Core().processEligibilityData(dir, EligibilityTable(
            {"C1", "O^Neil", "Ann", "", "", "", "", "", "", "", "", "", ""},
            {"C1", "Again", "Ann", "", "", "", "", "", "", "", "", "", ""},
            {"C2", "Roe", "Rick", "", "", "", "", "", "", "", "", "", ""}))
        ' C1's first row is kept and its repeat dropped. The caret in O^Neil is removed because
        ' the caret is the field separator, and the ten empty fields leave ten carets after Ann.
        Assert.Equal({"C1^ONeil^Ann^^^^^^^^^^", "C2^Roe^Rick^^^^^^^^^^", "99^TALDAVAN^3"}, IO.File.ReadAllLines(file))

        Dim missing As DataSet = EligibilityTable()
        missing.Tables(0).Columns.Remove("County")
        Dim ex As Exception = Assert.ThrowsAny(Of Exception)(Sub() Core().processEligibilityData(dir, missing))
        ' The message names both the setting, EligFileCol06, and the column it maps to, County,
        ' which is the sixth column of the table.
        Assert.Equal("EligFileCol06 -> County is not in the eligibility report schema.", ex.Message)
    End Sub

    <Fact>
    Public Sub MagellanClaimsFile_PairsEachReversalWithItsOwnFill_KeepsOneDuplicate_AndTotalsAccounts()
        Dim f As String = Path.Combine(TestDirs.Make("mag"), "claims.dat")
        IO.File.WriteAllLines(f, {
            ClaimLine("A1", "01", "N1", "20250101", "0000010000", "00001000", "F1", "B1", "N", "010", "00000000"),
            ClaimLine("A1", "01", "N1", "20250101", "0000010000", "-0001000", "F1", "B1", "N", "010", "00000000"),
            ClaimLine("B2", "02", "N2", "20250102", "0000010000", "00000500", "F2", "B1", "Y", "010", "00000000"),
            ClaimLine("B2", "02", "N2", "20250102", "0000010000", "00000500", "F2", "B1", "Y", "010", "00000000"),
            ClaimLine("B2", "02", "N3", "20250103", "0000010000", "00000700", "F2", "B2", "Y", "010", "00000000"),
            ClaimLine("C3", "01", "N1", "20250104", "0000010000", "00001000", "F1", "B1", "N", "010", "00000000"),
            ClaimLine("C3", "01", "N1", "20250104", "0000010000", "00001000", "F1", "B1", "N", "010", "00000000"),
            ClaimLine("C3", "01", "N1", "20250104", "0000010000", "-0001000", "F1", "B1", "N", "010", "00000000"),
            ClaimLine("C3", "01", "N1", "20250104", "0000010000", "-0001000", "F1", "B1", "N", "010", "00000000")})
        Dim m As New MagellanClaimsFile(f)
        Assert.Equal({"B2"}, m.UniqueClientIDs())
        Assert.Equal({4, 5}, m.RowsForClientID("B2").Select(Function(r) r.LineNumber))
        Dim sheet As String = f & ".acct"
        m.WriteAccountingCategories(sheet)
        ' The category names combine the fund, the DME flag and Primary or Secondary, matching
        ' coPay 01 and 02 as in the claims test. F1 nets to 0.00 because its 10.00 fills and
        ' reversals cancel, yet it still gets a line.
        Assert.Equal({"F1_DME_N_ADAP Primary,0.00,", "F2_DME_Y_ADAP Secondary,3.00,"}, IO.File.ReadAllLines(sheet))
    End Sub

    <Fact>
    Public Sub TimerMinutes_FallBackTo60_AndSaveIt()
        ' Zero, negative and non-numeric values all fall back to 60, and the fallback is written
        ' back to the settings.
        For Each bad As String In {"0", "-5", "soon"}
            Settings().SetValue("ClaimsFileTimerMins", bad)
            ' Run returns the method's Integer boxed as an Object.
            Assert.Equal(60, Run(GetType(CWADAPCore.CWADAPCore), Core(), "ClaimsFileTimerMins"))
            Assert.Equal("60", Settings().GetValue("ClaimsFileTimerMins"))
        Next
        Settings().SetValue("EligibilityFileTimerMins", "15")
        Assert.Equal(15, Run(GetType(CWADAPCore.CWADAPCore), Core(), "EligibilityFileTimerMins"))
    End Sub

    <Fact>
    Public Sub SettingsStore_KeepsValuesOverDefaults_AndPersists()
        Dim file As String = Path.Combine(TestDirs.Make("settings"), "Test.xml")
        Dim store As New SimpleSettings.SimpleSettings(file)
        Dim changes As Integer = 0
        ' Counts how often SettingsChanged is raised. Across the two identical SetValue calls and
        ' SetDefaultValues, the handler runs only once.
        AddHandler store.SettingsChanged, Sub() changes += 1
        store.SetValue("kept", "mine")
        store.SetValue("kept", "mine")
        ' The default for "kept" does not replace the value already set. "added" holds XML-special
        ' characters to test that they survive.
        store.SetDefaultValues(New List(Of SimpleSettings.SimpleNode) From {New SimpleSettings.SimpleNode("kept", "default"), New SimpleSettings.SimpleNode("added", "a & <b>")})
        Assert.Equal(1, changes)
        ' An unknown key reads as an empty string, not as Nothing or an error.
        Assert.Equal("", store.GetValue("never set"))
        ' A second store on the same file shows that both values were saved to disk, with & and <
        ' intact.
        Dim reloaded As New SimpleSettings.SimpleSettings(file)
        Assert.Equal("mine", reloaded.GetValue("kept"))
        Assert.Equal("a & <b>", reloaded.GetValue("added"))
    End Sub

    <Fact>
    Public Sub ReportFetcher_FailsForAReportTheServerDoesNotHave()
        UseStandIn()
        Settings().SetValue("EligFileReportPK", "00000000-0000-0000-0000-00000000dead")
        Dim ex As Exception = Assert.ThrowsAny(Of Exception)(Function() CWReportFetcher.ReportFetcher.Instance.FetchEligibilityReport())
        Assert.Contains("Unknown PK", ex.Message)
    End Sub
End Class
