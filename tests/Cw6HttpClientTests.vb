Imports System.Text
Imports Cw6HttpClient
Imports Cw6HttpClient.CwApi
Imports ezjson

Public Class Cw6HttpClientTests
    Implements IDisposable

    Private Const Jane As String = "6AB12D3A-B595-4D95-A50F-408825A9815B"
    Private ReadOnly standIn As New StandIn()
    Private ReadOnly sess As CwApiSession = standIn.WorkerSession()

    Public Sub Dispose() Implements IDisposable.Dispose
        standIn.Dispose()
    End Sub

    Private Shared Function Str(d As Dictionary(Of String, JSONValue), col As String, Optional row As Integer = 0) As String
        Return Doc.RowValFromColName(d, col, row).Rval.GetKnownString()
    End Function

    <Fact>
    Public Sub Logins_FillTheSession_AndLogoutEndsIt()
        Assert.Equal("DEMOUSER", sess.User)
        Assert.Equal("Central Administrative Domain", sess.DomainName)
        Assert.False(String.IsNullOrEmpty(sess.SessionToken))

        ' A phrase of the provider's name picks it, with the user's two-factor code.
        Dim adap As CwApiSession = standIn.NewSession()
        Session.Login(adap, "ADAPUSER", "adap-password", "246810", "melleza")
        Assert.Equal("7d1e4c1a-6a0b-4f57-9a6e-2c8f1b3d5e70", adap.DomainPK.ToLower())
        Assert.Equal("MELLEZA - ADAP", adap.DomainName)

        ' A provider PK, no code for a user who has none.
        Dim byPk As CwApiSession = standIn.NewSession()
        Session.Login(byPk, "DEMOWORKER", "worker-password", "50924B89-BD35-487A-9831-EDE299839436")
        Assert.Equal("Northside Clinic", byPk.DomainName)

        Session.Logout(sess)
        Dim ex As Exception = Assert.ThrowsAny(Of Exception)(Sub() Client.clientSearch(sess, "", "*", "", "", "", "", False))
        Assert.Contains("Invalid session token", ex.Message)
    End Sub

    <Fact>
    Public Sub Login_Refuses_WrongPassword_WrongCode_UnknownProviderAndDatabase()
        Assert.Contains("Invalid user name or password", Assert.ThrowsAny(Of Exception)(Sub() Session.APIWorkerLogin(standIn.NewSession(), "DEMOUSER", "nope", "default")).Message)
        Assert.Contains("Invalid two-factor code", Assert.ThrowsAny(Of Exception)(Sub() Session.Login(standIn.NewSession(), "ADAPUSER", "adap-password", "000000", "MELLEZA")).Message)
        Assert.Contains("No provider matches", Assert.ThrowsAny(Of Exception)(Sub() Session.Login(standIn.NewSession(), "DEMOUSER", "<password>", "no such clinic")).Message)
        Assert.Contains("Unknown database", Assert.ThrowsAny(Of Exception)(Sub() Session.APIWorkerLogin(standIn.NewSession(), "DEMOUSER", "<password>", "other")).Message)
    End Sub

    <Fact>
    Public Sub CertificateLogin_Works_AndATokenFromAnotherKeyIsRefused()
        Dim s As CwApiSession = standIn.NewSession()
        Session.AzureADOauthLogin(s, "client-id", 20, StandIn.Certificate, "api://records-server-stand-in", "DEMOUSER", "FFFFFFFF-0000-0000-0000-000000000002")
        Assert.Equal("DEMOUSER", s.User)
        Assert.Equal(3, s.AuthToken.GetKnownString().Split("."c).Length)

        Dim other As CwApiSession = standIn.NewSession()
        Dim ex As Exception = Assert.ThrowsAny(Of Exception)(Sub() Session.AzureADOauthLogin(other, "client-id", 20, StandIn.LoadCertificate("other"), "api://records-server-stand-in", "DEMOUSER", "FFFFFFFF-0000-0000-0000-000000000002"))
        Assert.Contains("signature", ex.Message)
        ex = Assert.ThrowsAny(Of Exception)(Sub() Session.AzureADOauthLogin(other, "client-id", 20, StandIn.Certificate, "api://elsewhere", "DEMOUSER", "FFFFFFFF-0000-0000-0000-000000000002"))
        Assert.Contains("audience", ex.Message)
        ex = Assert.ThrowsAny(Of Exception)(Sub() Session.AzureADOauthLogin(other, "client-id", -1, StandIn.Certificate, "api://records-server-stand-in", "DEMOUSER", "FFFFFFFF-0000-0000-0000-000000000002"))
        Assert.Contains("expired", ex.Message)
    End Sub

    <Fact>
    Public Sub Clients_Search_Add_PersonalInfo_Delete()
        Dim all As Dictionary(Of String, JSONValue) = Client.clientSearch(sess, "", "*", "", "", "", "", False)
        Assert.Equal(3, Doc.NumDocRows(all))
        Dim byId As Dictionary(Of String, JSONValue) = Client.clientSearch(sess, "", "", "", "", "jd0002", "", False)
        Assert.Equal("John", Str(byId, "firstName"))

        Dim pk As String = Guid.NewGuid().ToString()
        Client.addClient(sess, pk, "Fake", "", "Client", "1", "8/29/2005", False, False)
        Dim info As Dictionary(Of String, JSONValue) = Client.clientPersonalInfo(sess, pk, "", False)
        Assert.Equal("Male", Str(info, "gender"))
        Assert.Equal("2005-08-29", Str(info, "dob"))
        Assert.Equal(1, Doc.NumDocRows(Client.clientSearch(sess, "fake", "client", "", "", "", "", False)))

        Client.deleteClient(sess, pk)
        Assert.Equal(0, Doc.NumDocRows(Client.clientSearch(sess, "Fake", "Client", "", "", "", "", False)))
        Assert.Contains("Unknown ClientPK", Assert.ThrowsAny(Of Exception)(Sub() Client.clientPersonalInfo(sess, pk, "", False)).Message)
    End Sub

    <Fact>
    Public Sub Histories_ReturnTheClientsRows()
        Assert.Equal("Medical case management", Str(Service.ClientServices(sess, Jane), "Subservice"))
        Assert.Equal("Hepatitis C", Str(ScreeningLab.getScreeningLabHistory(sess, Jane), "tst_df_test_name"))
        Assert.Equal(4.0, Doc.RowValFromColName(Screening.getScreeningHistory(sess, Jane), "tst_score").Rval.GetKnownDouble())
        Assert.Equal("BIC/FTC/TAF", Str(Medication.getMedicationHistory(sess, Jane), "Abbreviation"))
        Assert.Equal("Dental", Str(Referral.getClientReferralList(sess, Jane), "srv_ct_label"))
        Assert.Equal("Syphilis", Str(AnnualScreening.getAnnualScreeningHistory(sess, Jane), "tst_df_test_name"))
        Assert.Equal("Medicaid", Str(InsuranceAssessment.getInsuranceAssessmentHistory(sess, Jane), "ins_tp_label"))
        Assert.Equal("118%", Str(PovertyLevel.getPovertyLevelHistory(sess, Jane), "PovertyLevel"))
        Dim custom As Dictionary(Of String, JSONValue) = CustomFields.GetClientAnnualCustomHistory(sess, Jane)
        Assert.Contains("cst_housing: Housing status", Doc.columnInformation(custom))
        Dim q2 As Dictionary(Of String, JSONValue) = AnnualReviewQuarter.getAnnualReviewQuarterHistory(sess, Jane, 2)
        Assert.Equal(1, Doc.NumDocRows(q2))
        Assert.Equal("2025-05-01", Str(q2, "cst_review_date"))
        Assert.Equal(0, Doc.NumDocRows(Service.ClientServices(sess, "F3BE87FF-003E-4F6D-A002-1E5B7C75010B")))
    End Sub

    <Fact>
    Public Sub Labs_AddThenDelete()
        Lab.addLab(sess, Jane, New Date(2025, 6, 1), "FFFFFFFF-0000-0000-0000-000000000002", "=", 200, "Viral Load added", "")
        Dim labs As Dictionary(Of String, JSONValue) = Lab.getLabHistory(sess, Jane)
        Assert.Equal(2, Doc.NumDocRows(labs))
        Assert.Equal("Viral Load", Str(labs, "ass_label", 1))
        Assert.Equal("Central Administrative Domain", Str(labs, "dmn_name", 1))
        Lab.deleteLab(sess, Str(labs, "tst_pk", 1))
        Assert.Equal(1, Doc.NumDocRows(Lab.getLabHistory(sess, Jane)))
        Assert.ThrowsAny(Of Exception)(Sub() Lab.addLab(sess, Jane, Date.Today, "no-such-assay", "=", 1, "", ""))
    End Sub

    <Fact>
    Public Sub Referral_RoundTrip()
        Dim d As Dictionary(Of String, JSONValue) = Referral.emptyReferralPart1(sess)
        Dim pk As String = Str(d, "PK")
        d = Referral.emptyReferralPart2(sess, Jane, d)
        Assert.Equal(pk, Str(d, "PK"))
        Doc.SetRowValForColumn(d, New JSONValue(sess.DomainPK), "rfr_from_dmn_fk", 0)
        Doc.SetRowValForColumn(d, New JSONValue("50924B89-BD35-487A-9831-EDE299839436"), "rfr_to_dmn_fk", 0)
        Doc.SetRowValForColumn(d, New JSONValue("Comment"), "rfr_comment", 0)
        Referral.addReferral(sess, Jane, d)

        d = Referral.getReferral(sess, pk)
        Assert.Equal("Northside Clinic", Str(d, "to_domain"))
        Doc.SetRowValForColumn(d, New JSONValue("Comment Edited"), "rfr_comment", 0)
        Referral.updateReferral(sess, d)
        Assert.Equal("Comment Edited", Str(Referral.getReferral(sess, pk), "rfr_comment"))
        Referral.deleteReferral(sess, pk)
        Assert.ThrowsAny(Of Exception)(Sub() Referral.getReferral(sess, pk))

        Referral.addReferral(sess, Jane, Date.Today, "01", "1", "50924B89-BD35-487A-9831-EDE299839436", "", "", "001", Nothing, "Other Comment", "", False, "")
        Dim list As Dictionary(Of String, JSONValue) = Referral.getClientReferralList(sess, Jane)
        Assert.Equal("Other Comment", Str(list, "rfr_comment", 1))
        Assert.Equal("Sent", Str(list, "direction", 1))
    End Sub

    <Fact>
    Public Sub CustomSubform_RoundTrip()
        Const typePK As String = "0125F8E0-3D89-4EBF-B934-91342B3581E9"
        Dim d As Dictionary(Of String, JSONValue) = CustomFields.getEmptyCustomSubform(sess, typePK)
        Dim pk As String = Str(d, "PK")
        Doc.SetRowValForColumn(d, New JSONValue(New Date(2025, 1, 2)), "cst_sb_date", 0)
        CustomFields.addCustomSubformRecord(sess, Jane, d)
        d = CustomFields.getCustomSubformRecord(sess, pk, typePK)
        Assert.Equal("2025-01-02", Str(d, "cst_sb_date"))
        Doc.SetRowValForColumn(d, New JSONValue(50.0), "f9323d2eb87b747a2a1d2157a76c0d507", 0)
        CustomFields.updateCustomSubformRecord(sess, d)
        Assert.Equal(50.0, Doc.RowValFromColName(CustomFields.getCustomSubformRecord(sess, pk, typePK), "f9323d2eb87b747a2a1d2157a76c0d507").Rval.GetKnownDouble())
        Assert.ThrowsAny(Of Exception)(Sub() CustomFields.getCustomSubformRecord(sess, pk, "054661D9-ADFB-4A84-9BA3-3480E80D6582"))
        CustomFields.deleteCustomSubformRecord(sess, pk, typePK)
        Assert.ThrowsAny(Of Exception)(Sub() CustomFields.getCustomSubformRecord(sess, pk, typePK))
    End Sub

    <Fact>
    Public Sub CustomTab_AndAttachmentDownload()
        Dim tab As Dictionary(Of String, JSONValue) = CustomFields.getCustomClientTab(sess, "A1000000-0000-4000-8000-000000000001", 1)
        Dim fk As String = Str(tab, "cst_tab1_documents")
        Dim list As Dictionary(Of String, JSONValue) = CustomFields.getAttachmentList(sess, fk)
        Assert.Equal("consent", Str(list, "att_file_name"))
        Dim target As String = Path.Combine(TestDirs.Make("att"), "consent.txt")
        CustomFields.getAttachmentFileStream(sess, Str(list, "att_pk")).saveToFile(target)
        Assert.Equal("Consent form for Jane Sample." & vbLf, File.ReadAllText(target))
        ' A client with no values still gets every column, blank.
        Assert.Equal("", Str(CustomFields.getCustomClientTab(sess, "A1000000-0000-4000-8000-000000000003", 1), "cst_tab1_notes"))
    End Sub

    <Fact>
    Public Sub ComboBox_AddThenRead()
        Const record As String = "60b2b76d-c5d2-49cb-833b-4e2c663ddfd2"
        Assert.Equal("", Str(CustomFields.emptyComboBoxValue(sess, record), "Code"))
        CustomFields.addComboBoxValue(sess, record, "Unknown_X9999", "X9999")
        Dim values As Dictionary(Of String, JSONValue) = CustomFields.getComboBoxValues(sess, record, "05")
        Assert.Equal(3, Doc.NumDocRows(values))
        Assert.Equal("X9999", Str(values, "Code", 2))
        Assert.Equal(3.0, Doc.RowValFromColName(values, "PK", 2).Rval.GetKnownDouble())
    End Sub

    <Fact>
    Public Sub Report_CreateThenCsv_AppliesItsCriteria()
        Const pk As String = "12345678-0000-4000-8000-000000000009"
        Assert.False(CustReport.customReportExists(sess, "Test Report"))
        CustReport.addReport(sess, pk, "Test Report", "01", "test")
        Assert.True(CustReport.customReportExists(sess, "Test Report"))
        CustReport.addReportSelectField(sess, pk, "lastName")
        CustReport.addReportSelectField(sess, pk, "clientDOB")
        CustReport.addReportSelectField(sess, pk, "PK")
        CustReport.addNotNullReportCriterion(sess, pk, "APA_Enrl_Date", Nothing)
        Assert.Equal("lastName,clientDOB,PK|Sample,1980-05-01," & Jane & "|Doughnutman,1975-11-23,F3BE87FF-003E-4F6D-A002-1E5B7C75010B|", Csv(pk))

        Dim subfilter As Dictionary(Of String, JSONValue) = CustReport.EmptySubfilter(sess, "APA_Date_Closed", True)
        Doc.SetRowValForColumn(subfilter, New JSONValue("2025-06-30"), "crt_equals1", 0)
        CustReport.addReportCriterion(sess, pk, "APA_Date_Closed", subfilter, "01", "", "", False, False)
        Assert.Equal("lastName,clientDOB,PK|Doughnutman,1975-11-23,F3BE87FF-003E-4F6D-A002-1E5B7C75010B|", Csv(pk))
        Assert.Contains("Unknown PK", Assert.ThrowsAny(Of Exception)(Sub() Csv("no-such-report")).Message)
    End Sub

    Private Function Csv(pk As String) As String
        Using r As New StreamReader(CustReport.GetReportCsvStream(sess, pk, Nothing, Nothing, "", False, False))
            Return r.ReadToEnd().Replace(vbCrLf, "|")
        End Using
    End Function

    <Fact>
    Public Sub ResetPassword_IsTheOneTheNextLoginNeeds()
        User.ResetPassword(sess, "063A1CD1-31A9-430F-B78C-08B4255CB596", "DEMOWORKER", "new-one")
        Assert.ThrowsAny(Of Exception)(Sub() Session.APIWorkerLogin(standIn.NewSession(), "DEMOWORKER", "worker-password", "default"))
        Session.APIWorkerLogin(standIn.NewSession(), "DEMOWORKER", "new-one", "default")
    End Sub
End Class

Public Class EzJsonTests
    <Fact>
    Public Sub Parser_ReadsEscapesNestingNumbersAndLiterals()
        Dim d As Dictionary(Of String, JSONValue) = (New JSONStreamer).ReadJSONData(
            "{ ""s"": ""a\""b\\c\/d\n\u00e9"", ""n"": -12.5e1, ""i"": 7, ""t"": true, ""f"": false, ""z"": null, ""arr"": [1, [2], {""k"": ""v""}], ""o"": {""p"": {""q"": ""deep""}} }")
        Assert.Equal("a""b\c/d" & vbLf & "é", d("s").GetKnownString())
        Assert.Equal(-125.0, d("n").GetKnownDouble())
        Assert.Equal("7", d("i").GetKnownString())
        Assert.True(d("t").GetKnownBoolean())
        Assert.False(d("f").GetKnownBoolean())
        Assert.Null(d("z").getValueAsObject())
        Assert.Equal(2.0, d("arr").GetKnownArrayAsList()(1).GetKnownArrayAsList()(0).GetKnownDouble())
        Assert.Equal("v", d("arr").GetKnownArrayAsList()(2).GetKnownObjectAsDictionary()("k").GetKnownString())
        Assert.Equal("deep", JSON.GetValueOf("o/p/q", d).Rval.GetKnownString())
        Assert.False(JSON.GetValueOf("o/x/q", d).Found)
    End Sub

    <Fact>
    Public Sub Parser_RefusesBrokenText()
        For Each bad As String In {"{""a"": 1", "{""a"": tru}", "{""a"": ""x}", "[1, 2]", "{""a"": 1} x", "{""a"": ""\q""}"}
            Assert.Throws(Of FormatException)(Sub() Call (New JSONStreamer).ReadJSONData(bad))
        Next
    End Sub

    <Fact>
    Public Sub Encoder_EscapesAndRoundTrips()
        Dim d As New Dictionary(Of String, JSONValue) From {
            {"s", New JSONValue("q""b\" & vbCrLf & vbTab & ChrW(1))}, {"n", New JSONValue(0.1)}, {"big", New JSONValue(1.0E+20)},
            {"b", New JSONValue(True)}, {"nil", New JSONValue(CStr(Nothing))}, {"d", New JSONValue(New Date(2025, 3, 4))},
            {"l", New JSONValue(New List(Of JSONValue) From {New JSONValue(1.0), New JSONValue(New Dictionary(Of String, JSONValue))})}}
        Dim text As String = JSON.EncodeToStr(d)
        Assert.Equal("{""s"":""q\""b\\\r\n\t\u0001"",""n"":0.1,""big"":1E+20,""b"":true,""nil"":null,""d"":""2025-03-04"",""l"":[1,{}]}", text)
        Assert.Equal(text, JSON.EncodeToStr((New JSONStreamer).ReadJSONData(text)))
    End Sub
End Class
