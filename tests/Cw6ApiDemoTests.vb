Imports System.Threading
Imports Cw6ApiDemo
Imports Cw6HttpClient
Imports Cw6HttpClient.CwApi

''' <summary>
''' Each test gets its own StandIn and logged-in worker session: xUnit builds a new instance per
''' test and calls Dispose after it. Field initializers run in order, so standIn exists before
''' WorkerSession is called.
''' </summary>
Public Class Cw6ApiDemoTests
    Implements IDisposable

    Private ReadOnly standIn As New StandIn()
    Private ReadOnly sess As CwApiSession = standIn.WorkerSession()

    Public Sub Dispose() Implements IDisposable.Dispose
        standIn.Dispose()
    End Sub

    ''' <summary>Runs a scenario in a fresh working folder, where its "C:\" paths land on Linux.</summary>
    Private Function InWorkDir(scenario As Action) As String
        Dim dir As String = TestDirs.Make("demo"), old As String = Directory.GetCurrentDirectory()
        ' On Linux "C:\" is not rooted, so this makes a folder literally named "C:\" inside dir.
        ' The scenario's "C:\..." paths then resolve against the working folder set next.
        Directory.CreateDirectory(Path.Combine(dir, "C:\"))
        Directory.SetCurrentDirectory(dir)
        Try
            scenario()
        Finally
            ' The current directory is process-wide, so it is restored even when the scenario
            ' throws.
            Directory.SetCurrentDirectory(old)
        End Try
        Return dir
    End Function

    <Fact>
    Public Sub AddAndDeleteClientDemo_LeavesNothingBehind_AndLogsOut()
        ' This baseline lets the test check that the demo's lab is removed again.
        Dim labsBefore As Integer = standIn.Server.Table("Client_Lab_History").Count
        Dim out As New StringWriter, oldOut As TextWriter = Console.Out, oldIn As TextReader = Console.In
        Console.SetOut(out)
        ' A single newline as console input, so a read waiting for Enter returns at once.
        Console.SetIn(New StringReader(vbLf))
        Try
            Module1.RunAddAndDeleteClientDemo(sess)
        Finally
            Console.SetOut(oldOut)
            Console.SetIn(oldIn)
        End Try
        Assert.Contains("tst_pk: tst_pk", out.ToString())
        Assert.Contains("Client Deleted", out.ToString())
        Assert.Equal(3, standIn.Server.Table("Clients").Count)
        Assert.Equal(labsBefore, standIn.Server.Table("Client_Lab_History").Count)
        ' The demo logs out at the end, so a later search on the same session fails.
        Assert.ThrowsAny(Of Exception)(Sub() Client.clientSearch(sess, "", "*", "", "", "", "", False))
    End Sub

    <Fact>
    Public Sub AddTenThousandClients_AddsTheFile_SkippingAnUnmappedGender()
        Module1.RunAddTenThousandClients(sess)
        Dim names As List(Of String) = standIn.Server.Table("Clients").ConvertAll(Function(c) c("lastName").GetKnownString())
        Assert.Equal(7, names.Count)
        Assert.Contains("Turing", names)
        ' Milner is absent because the row with the unmapped gender is skipped; the other rows are
        ' still added.
        Assert.DoesNotContain("Milner", names)
        Dim hopper = standIn.Server.Table("Clients").Find(Function(c) c("lastName").GetKnownString() = "Hopper")
        Assert.Equal("Transgender FtM", hopper("gender").GetKnownString())
        Assert.Equal("1976-12-09", hopper("dob").GetKnownString())
    End Sub

    <Fact>
    Public Sub AddLabsForExistingClients_AddsLabsUntilTheSessionEnds()
        Dim before As Integer = standIn.Server.Table("Client_Lab_History").Count
        ' The loop runs on its own thread because it ends only when a call fails.
        Dim worker As New Thread(Sub() Module1.AddLabsForExistingClients(sess))
        Dim oldOut As TextWriter = Console.Out
        Console.SetOut(TextWriter.Null)
        Try
            worker.Start()
            Dim deadline As Date = Now.AddSeconds(20)
            ' Polls every 50 ms until at least three labs are added or 20 seconds pass.
            While standIn.Server.Table("Client_Lab_History").Count < before + 3 AndAlso Now < deadline
                Thread.Sleep(50)
            End While
            ' Logging out makes the loop's next call fail, and the thread must then end within 5
            ' seconds.
            Session.Logout(sess)
            Assert.True(worker.Join(5000), "the loop did not end at the first failing call")
        Finally
            Console.SetOut(oldOut)
        End Try
        ' The rows after the baseline count are the ones the loop appended.
        Dim added = standIn.Server.Table("Client_Lab_History").Skip(before).ToList()
        Assert.True(added.Count >= 3)
        Assert.All(added, Sub(l) Assert.Equal("Viral Load", l("ass_label").GetKnownString()))
    End Sub

    <Fact>
    Public Sub GetAttachmentCustomTabFileForClient_DownloadsJanesFile()
        Dim dir As String = InWorkDir(Sub() Module1.GetAttachmentCustomTabFileForClient(sess))
        ' With "C:\" as its own part, the path puts consent.txt inside the "C:\" folder. In the
        ' next test, "C:\clientInfoLog.txt" is instead one file name directly in dir.
        Assert.Equal("Consent form for Jane Sample." & vbLf, File.ReadAllText(Path.Combine(dir, "C:\", "consent.txt")))
    End Sub

    <Fact>
    Public Sub GetClientInformation_WritesTheReport()
        Dim dir As String = InWorkDir(Sub() Module1.GetClientInformation(sess))
        Dim report As String = File.ReadAllText(Path.Combine(dir, "C:\clientInfoLog.txt"))
        Assert.StartsWith("*** CLIENT INFO ***", report)
        Assert.Contains("Custom Tab information", report)
        ' The report may describe any of the three clients, so the name is matched by pattern and
        ' the poverty level is checked only for Jane.
        Assert.Matches("\* First Name: (Jane|John|Maria)", report)
        If report.Contains("Jane") Then Assert.Contains("* Federal Poverty Level: 118%", report)
    End Sub

    <Fact>
    Public Sub CustomSubforms_AddsUpdatesAndDeletesItsRecord()
        Module1.CustomSubforms(sess)
        ' After the add, the update and the delete, the subform table is empty.
        Assert.Empty(standIn.Server.Table("CST_Subform"))
    End Sub

    <Fact>
    Public Sub Referrals_ResetsThePassword_AndLeavesTheQuickReferral()
        Module1.Referrals(sess)
        ' This login throws on a wrong password, so its success shows the reset took effect.
        Session.APIWorkerLogin(standIn.NewSession(), "DEMOWORKER", "<new-password>", "default")
        ' Skip(1) passes over the one referral row the server holds before the demo runs.
        Dim added = standIn.Server.Table("Client_Referral_List").Skip(1).ToList()
        Assert.Single(added)
        Assert.Equal("Other Comment", added(0)("rfr_comment").GetKnownString())
        Assert.Equal("Northside Clinic", added(0)("to_domain").GetKnownString())
    End Sub

    <Fact>
    Public Sub GenderRFK_MapsLabels_AndRefusesAnUnknownOne()
        ' "MALE" shows that labels are matched without regard to case.
        Assert.Equal("1", Module1.GenderRFK("MALE"))
        Assert.Equal("4", Module1.GenderRFK("Transgender MtF"))
        Assert.Equal("9", Module1.GenderRFK("unknown"))
        Assert.Contains("Unknown gender label found: x", Assert.ThrowsAny(Of Exception)(Sub() Module1.GenderRFK("x")).Message)
    End Sub

    <Fact>
    Public Sub RandomDate_StaysIn1990To2019_WithDaysUpTo28()
        ' The fixed seed makes the 500 draws identical on every run. Days up to 28 are valid in
        ' every month.
        Dim dice As New Random(7)
        For i As Integer = 1 To 500
            Dim d As Date = Module1.RandomDate(dice)
            Assert.InRange(d.Year, 1990, 2019)
            Assert.InRange(d.Day, 1, 28)
        Next
    End Sub
End Class
