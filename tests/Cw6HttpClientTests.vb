Imports Cw6HttpClient
Imports Cw6HttpClient.CwApi
Imports ezjson

Public Class Cw6HttpClientTests
    Implements IDisposable

    ''' <summary>
    ''' PK of the client whose histories the checks below read.
    ''' </summary>
    Private Const Jane As String = "6AB12D3A-B595-4D95-A50F-408825A9815B"
    Private ReadOnly standIn As New StandIn()
    Private ReadOnly sess As CwApiSession = standIn.WorkerSession()

    Public Sub Dispose() Implements IDisposable.Dispose
        standIn.Dispose()
    End Sub

    ''' <summary>
    ''' Returns the text of column col in the given row, or in the first row by default.
    ''' </summary>
    Private Shared Function Str(d As Dictionary(Of String, JSONValue), col As String, Optional row As Integer = 0) As String
        Return Doc.RowValFromColName(d, col, row).Rval.GetKnownString()
    End Function

    <Fact>
    Public Sub Logins_FillTheSession_AndLogoutEndsIt()
        Assert.Equal("DEMOUSER", sess.User)
        Assert.Equal("Central Administrative Domain", sess.DomainName)
        Assert.False(String.IsNullOrEmpty(sess.SessionToken))
        ' The login's cookie is base64 with its "==" padding.
        Assert.Equal(24, sess.cookieJar.GetCookies(New Uri(sess.ApiUrl()))("XSRF-TOKEN").Value.Length)

        ' A phrase of the provider's name picks it, with the user's two-factor code.
        Dim adap As CwApiSession = standIn.NewSession()
        ' The last argument is a phrase: "melleza" matches "MELLEZA - ADAP" regardless of case.
        ' "246810" is the two-factor code.
        Session.Login(adap, "ADAPUSER", "adap-password", "246810", "melleza")
        ' Lower-cased so the comparison does not depend on the PK's case.
        Assert.Equal("7d1e4c1a-6a0b-4f57-9a6e-2c8f1b3d5e70", adap.DomainPK.ToLower())
        Assert.Equal("MELLEZA - ADAP", adap.DomainName)

        ' A provider PK, no code for a user who has none.
        Dim byPk As CwApiSession = standIn.NewSession()
        ' Four arguments: a provider PK in place of the phrase, and no code.
        Session.Login(byPk, "DEMOWORKER", "worker-password", "50924B89-BD35-487A-9831-EDE299839436")
        Assert.Equal("Northside Clinic", byPk.DomainName)

        Session.Logout(sess)
        ' After logout, calls on the session fail; the search shows the message.
        Dim ex As Exception = Assert.ThrowsAny(Of Exception)(Sub() Client.clientSearch(sess, "", "*", "", "", "", "", False))
        Assert.Contains("Invalid session token", ex.Message)
    End Sub

    <Fact>
    Public Sub Login_Refuses_WrongPassword_WrongCode_UnknownProviderAndDatabase()
        ' Each case fails at a different check: the password, the two-factor code, the provider
        ' lookup and the database name ("other" instead of "default").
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
        ' The token splits into three dot-separated parts: header, payload and signature.
        Assert.Equal(3, s.AuthToken.GetKnownString().Split("."c).Length)

        Dim other As CwApiSession = standIn.NewSession()
        ' Three failing cases follow: a certificate from another key, a different audience, and -1
        ' in place of 20. Each fails with a message naming the check that refused it.
        Dim ex As Exception = Assert.ThrowsAny(Of Exception)(Sub() Session.AzureADOauthLogin(other, "client-id", 20, StandIn.LoadCertificate("other"), "api://records-server-stand-in", "DEMOUSER", "FFFFFFFF-0000-0000-0000-000000000002"))
        Assert.Contains("signature", ex.Message)
        ex = Assert.ThrowsAny(Of Exception)(Sub() Session.AzureADOauthLogin(other, "client-id", 20, StandIn.Certificate, "api://elsewhere", "DEMOUSER", "FFFFFFFF-0000-0000-0000-000000000002"))
        Assert.Contains("audience", ex.Message)
        ex = Assert.ThrowsAny(Of Exception)(Sub() Session.AzureADOauthLogin(other, "client-id", -1, StandIn.Certificate, "api://records-server-stand-in", "DEMOUSER", "FFFFFFFF-0000-0000-0000-000000000002"))
        Assert.Contains("expired", ex.Message)
    End Sub

    <Fact>
    Public Sub Histories_ReturnTheClientsRows()
        Assert.Equal("Medical case management", Str(Service.ClientServices(sess, Jane), "Subservice"))
        Assert.Equal("Hepatitis C", Str(ScreeningLab.getScreeningLabHistory(sess, Jane), "tst_df_test_name"))
        ' The score is read as a number, not as text.
        Assert.Equal(4.0, Doc.RowValFromColName(Screening.getScreeningHistory(sess, Jane), "tst_score").Rval.GetKnownDouble())
        Assert.Equal("BIC/FTC/TAF", Str(Medication.getMedicationHistory(sess, Jane), "Abbreviation"))
        Assert.Equal("Dental", Str(Referral.getClientReferralList(sess, Jane), "srv_ct_label"))
        Assert.Equal("Syphilis", Str(AnnualScreening.getAnnualScreeningHistory(sess, Jane), "tst_df_test_name"))
        Assert.Equal("Medicaid", Str(InsuranceAssessment.getInsuranceAssessmentHistory(sess, Jane), "ins_tp_label"))
        Assert.Equal("118%", Str(PovertyLevel.getPovertyLevelHistory(sess, Jane), "PovertyLevel"))
        Dim custom As Dictionary(Of String, JSONValue) = CustomFields.GetClientAnnualCustomHistory(sess, Jane)
        ' columnInformation lists each column as "name: label".
        Assert.Contains("cst_housing: Housing status", Doc.columnInformation(custom))
        ' The quarter argument, 2, narrows the annual review history to one row, dated 2025-05-01.
        Dim q2 As Dictionary(Of String, JSONValue) = AnnualReviewQuarter.getAnnualReviewQuarterHistory(sess, Jane, 2)
        Assert.Equal(1, Doc.NumDocRows(q2))
        Assert.Equal("2025-05-01", Str(q2, "cst_review_date"))
        ' A client with no services gives zero rows rather than an error.
        Assert.Equal(0, Doc.NumDocRows(Service.ClientServices(sess, "F3BE87FF-003E-4F6D-A002-1E5B7C75010B")))
    End Sub
End Class

Public Class EzJsonTests
    <Fact>
    Public Sub Parser_ReadsEscapesNestingNumbersAndLiterals()
        ' One document covers string escapes, an exponent number, literals, null, nested arrays
        ' and nested objects.
        Dim d As Dictionary(Of String, JSONValue) = (New JSONStreamer).ReadJSONData(
            "{ ""s"": ""a\""b\\c\/d\n\u00e9"", ""n"": -12.5e1, ""i"": 7, ""t"": true, ""f"": false, ""z"": null, ""arr"": [1, [2], {""k"": ""v""}], ""o"": {""p"": {""q"": ""deep""}} }")
        Assert.Equal("a""b\c/d" & vbLf & "é", d("s").GetKnownString())
        ' -12.5e1 is -12.5 × 10, which is -125.
        Assert.Equal(-125.0, d("n").GetKnownDouble())
        ' An integer reads back as its text, "7".
        Assert.Equal("7", d("i").GetKnownString())
        Assert.True(d("t").GetKnownBoolean())
        Assert.False(d("f").GetKnownBoolean())
        Assert.Null(d("z").getValueAsObject())
        Assert.Equal(2.0, d("arr").GetKnownArrayAsList()(1).GetKnownArrayAsList()(0).GetKnownDouble())
        Assert.Equal("v", d("arr").GetKnownArrayAsList()(2).GetKnownObjectAsDictionary()("k").GetKnownString())
        ' GetValueOf walks nested objects along a "/" path. A key missing on the way gives Found =
        ' False instead of throwing.
        Assert.Equal("deep", JSON.GetValueOf("o/p/q", d).Rval.GetKnownString())
        Assert.False(JSON.GetValueOf("o/x/q", d).Found)
    End Sub

    <Fact>
    Public Sub Parser_RefusesBrokenText()
        ' The inputs are: a missing closing brace, a misspelt literal, an unterminated string, an
        ' array at top level, text after the object, and an unknown escape \q.
        For Each bad As String In {"{""a"": 1", "{""a"": tru}", "{""a"": ""x}", "[1, 2]", "{""a"": 1} x", "{""a"": ""\q""}"}
            ' Assert.Throws requires exactly FormatException, not a subclass of it.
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
        ' Parsing and re-encoding gives the same text; the date comes back as a plain string with
        ' the same characters.
        Assert.Equal(text, JSON.EncodeToStr((New JSONStreamer).ReadJSONData(text)))
    End Sub
End Class
