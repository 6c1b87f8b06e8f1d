Imports System.Threading
Imports Cw6HttpClient
Imports Cw6HttpClient.CwApi

Module Module1

    Enum ApiProgram
        AddAndDeleteClientDemo
        AddTenThousandClients
        AddLabsForExistingClients
        GetAttachmentCustomTabFileForClient
        GetClientInformation
        CustomSubforms
        Referrals
    End Enum


    Sub Main()
        Dim useSSL As Boolean = False
        Dim serverName As String = "localhost"
        Dim databaseName As String = "default"
        Dim sess As CwApiSession
        Dim workingDir As String = ""
        Dim use2FA As Boolean = False
        ' Only the scenario named here runs; change it to pick another.
        Dim prog As ApiProgram = ApiProgram.Referrals

        ' Certificate login always switches SSL on, whatever useSSL was set to above.
        If (use2FA) Then
            useSSL = True
            ' For Azure Certificate Auth
            sess = New CwApiSession(useSSL, "demo-host.example", "8080", "careware")
            Dim clientId As String = "<azure-client-id>"
            Dim serviceResourceId As String = "<azure-service-resource-id>"
            Dim cert As New System.Security.Cryptography.X509Certificates.X509Certificate2("C:\test\test_cert\self-signed.pfx", "<certificate-password>", System.Security.Cryptography.X509Certificates.X509KeyStorageFlags.Exportable)
            Session.AzureADOauthLogin(sess, clientId, 20, cert, serviceResourceId, "DEMOUSER", "FFFFFFFF-0000-0000-0000-000000000002")
        Else
            '8080 is the default port number on the CWServer. 
            '443 is the default port number when useSSL property is true and SSl is enabled on the site (As in 6.33)
            ' For Worker Auth
            sess = New CwApiSession(useSSL, serverName, 8081, "careware")

            Session.APIWorkerLogin(sess, "DEMOUSER", "<password>", databaseName)
        End If

        Console.WriteLine(sess.ToString)
        ' Only RunAddAndDeleteClientDemo logs out and waits for Enter; every other scenario ends
        ' with the session still open.
        Select Case prog
            Case ApiProgram.AddAndDeleteClientDemo
                RunAddAndDeleteClientDemo(sess)
            Case ApiProgram.AddTenThousandClients
                RunAddTenThousandClients(sess)
                ' Adds batches of 10 labs for random existing clients.
            Case ApiProgram.AddLabsForExistingClients
                AddLabsForExistingClients(sess)
                ' Client from a search, random attachment field of the first custom tab, random attachment (from list) and then
                ' download to the "c:\" directory.
            Case ApiProgram.GetAttachmentCustomTabFileForClient
                GetAttachmentCustomTabFileForClient(sess)
                ' Random client, and retrieve their full history
            Case ApiProgram.GetClientInformation
                GetClientInformation(sess)
            Case ApiProgram.CustomSubforms
                ' Update/ Edit custom subform record.
                CustomSubforms(sess)
            Case ApiProgram.Referrals
                ' Update/ Edit Referral.
                Referrals(sess)
        End Select
    End Sub

    Public Sub Login(ByVal sess As CwApiSession, userName As String, password As String, providerName As String, twoFactorCode As String)
        ' A Nothing code also equals "" in a Visual Basic string comparison, so it selects the
        ' overload without a code.
        If twoFactorCode = "" Then
            CwApi.Session.Login(sess, userName, password, providerName)
        Else
            CwApi.Session.Login(sess, userName, password, twoFactorCode, providerName)
        End If
    End Sub

    Public Sub CustomSubforms(ByVal sess As CwApiSession)
        Dim rnd As New Random

        'Get random client
        Dim AllClientsDoc As Dictionary(Of String, ezjson.JSONValue) = Client.clientSearch(sess, "", "*", "", "", "", "", False)
        Dim randomRow As Integer = rnd.Next(0, AllClientsDoc("Rows").GetKnownArrayAsList.Count)

        Dim MapClientPK As String = Doc.RowValFromColName(AllClientsDoc, "MapClientPK", randomRow).Rval.GetKnownString
        Dim ClientPK As String = Doc.RowValFromColName(AllClientsDoc, "ClientPK", randomRow).Rval.GetKnownString

        Dim subformDoc As Dictionary(Of String, ezjson.JSONValue) = CustomFields.getEmptyCustomSubform(sess, "0125F8E0-3D89-4EBF-B934-91342B3581E9")
        ' The PK is read from the empty document before it is saved, and the later fetch and
        ' delete use it, so the saved record must keep this key.
        Dim subformPK As String = Doc.RowValFromColName(subformDoc, "PK", 0).Rval.GetKnownString

        'update empty custom subform with some value
        Doc.SetRowValForColumn(subformDoc, New ezjson.JSONValue(DateTime.Today), "cst_sb_date", 0)

        ' The same subform type key is passed to the get, add and delete steps and must stay
        ' identical in all three. The update below goes to the record read back after saving, not
        ' to the document added here.
        CustomFields.addCustomSubformRecord(sess, ClientPK, subformDoc)

        ' Get the saved custom subform record
        subformDoc = CustomFields.getCustomSubformRecord(sess, subformPK, "0125F8E0-3D89-4EBF-B934-91342B3581E9")

        'update custom subform record with some value
        Doc.SetRowValForColumn(subformDoc, New ezjson.JSONValue(50.0), "f9323d2eb87b747a2a1d2157a76c0d507", 0)

        ' Save custom subform record to client record in database
        CustomFields.updateCustomSubformRecord(sess, subformDoc)

        'Delete the new Custom Subform
        CustomFields.deleteCustomSubformRecord(sess, subformPK, "0125F8E0-3D89-4EBF-B934-91342B3581E9")
        Dim placeHolder As String = ""
    End Sub

    Public Sub Referrals(ByVal sess As CwApiSession)
        ' Runs before any referral work and changes that worker's password on every run.
        User.ResetPassword(sess, "063A1CD1-31A9-430F-B78C-08B4255CB596", "DEMOWORKER", "<new-password>")

        Dim rnd As New Random

        'Get random client
        Dim AllClientsDoc As Dictionary(Of String, ezjson.JSONValue) = Client.clientSearch(sess, "", "*", "", "", "", "", False)
        Dim randomRow As Integer = rnd.Next(0, AllClientsDoc("Rows").GetKnownArrayAsList.Count)

        Dim MapClientPK As String = Doc.RowValFromColName(AllClientsDoc, "MapClientPK", randomRow).Rval.GetKnownString
        Dim ClientPK As String = Doc.RowValFromColName(AllClientsDoc, "ClientPK", randomRow).Rval.GetKnownString

        ' Get Empty Referral and modify before adding
        Dim referralDoc As Dictionary(Of String, ezjson.JSONValue) = Referral.getClientReferralList(sess, ClientPK)

        ' This replaces the list fetched above; from here on referralDoc holds the new referral.
        referralDoc = Referral.emptyReferralPart1(sess)
        Doc.SetRowValForColumn(referralDoc, New ezjson.JSONValue(DateTime.Today), "rfr_date", 0)  'date of referral
        Doc.SetRowValForColumn(referralDoc, New ezjson.JSONValue("1"), "rfr_rfr_tp_rfk", 0) 'Type of referral 
        Doc.SetRowValForColumn(referralDoc, New ezjson.JSONValue("50924B89-BD35-487A-9831-EDE299839436"), "rfr_rfr_prv_rfk", 0)   ' Provider who created referral 
        Doc.SetRowValForColumn(referralDoc, New ezjson.JSONValue("001"), "rfr_srv_ct_rfk", 0)   ' subtype of referral
        ' Read after part 1; the fetch, edit and delete below all use this key, so part 2 and
        ' addReferral must keep it.
        Dim referralPk As String = Doc.RowValFromColName(referralDoc, "PK", 0).Rval.GetKnownString

        ' Part 2 takes the document as edited after part 1 and returns the one that is edited
        ' next.
        referralDoc = Referral.emptyReferralPart2(sess, ClientPK, referralDoc)
        Doc.SetRowValForColumn(referralDoc, New ezjson.JSONValue(ClientPK), "rfr_cln_fk", 0)   'change client to current client
        Doc.SetRowValForColumn(referralDoc, New ezjson.JSONValue(DateTime.Today), "rfr_date_referred", 0) 'Add the date of the referral
        ' The sending provider is the one the session is logged in to.
        Doc.SetRowValForColumn(referralDoc, New ezjson.JSONValue(sess.DomainPK), "rfr_from_dmn_fk", 0) 'Provider sending referral
        Doc.SetRowValForColumn(referralDoc, New ezjson.JSONValue("01"), "rfr_rfr_st_rfk", 0)   ' Status of referral
        Doc.SetRowValForColumn(referralDoc, New ezjson.JSONValue("50924B89-BD35-487A-9831-EDE299839436"), "rfr_to_dmn_fk", 0)   'provider to send referral to
        Doc.SetRowValForColumn(referralDoc, New ezjson.JSONValue(""), "rfr_ext_pr_fk", 0)   'Add Provider Name if sending to outside provider
        Doc.SetRowValForColumn(referralDoc, New ezjson.JSONValue(""), "rfr_sbs_fk", 0)   ' leave blank
        ' Set both before and after part 2; keep the two values the same.
        Doc.SetRowValForColumn(referralDoc, New ezjson.JSONValue("001"), "rfr_srv_ct_rfk", 0)   ' subtype of referral
        Doc.SetRowValForColumn(referralDoc, New ezjson.JSONValue(""), "rfr_date_received", 0) ' Leave as null unless completing referral
        Doc.SetRowValForColumn(referralDoc, New ezjson.JSONValue("Comment"), "rfr_comment", 0) ' comment
        Doc.SetRowValForColumn(referralDoc, New ezjson.JSONValue(""), "rfr_srv_fk", 0)
        Doc.SetRowValForColumn(referralDoc, New ezjson.JSONValue(False), "rfr_is_silent", 0)  ' referral is not silent. Users can change setting according to clinical workflow.
        Doc.SetRowValForColumn(referralDoc, New ezjson.JSONValue(""), "rfr_rfr_cl_fk", 0) 'can be left as null unless there is a class in Careware.

        ' Add the new referral
        Referral.addReferral(sess, ClientPK, referralDoc)

        'Get the referral by PK and edit
        referralDoc = Referral.getReferral(sess, referralPk)
        Doc.SetRowValForColumn(referralDoc, New ezjson.JSONValue("Comment Edited"), "rfr_comment", 0) ' comment
        Referral.updateReferral(sess, referralDoc)

        'Delete referral
        Referral.deleteReferral(sess, referralPk)

        'When you are sure you want to add a referral quickly and don't need all the fields, use our data free function here
        Referral.addReferral(sess, ClientPK, DateTime.Today, "01", "1", "50924B89-BD35-487A-9831-EDE299839436", "", "", "001", Nothing, "Other Comment", "", False, "")

        ' The second referral added above is never deleted, so every run leaves one referral on
        ' the chosen client.
        Dim placeHolder As String = "" ' add a breakpoint here to review the state of referral in your database

    End Sub

    Public Sub GetClientInformation(ByVal sess As CwApiSession)
        Dim rnd As New Random

        'Get random client
        Dim AllClientsDoc As Dictionary(Of String, ezjson.JSONValue) = Client.clientSearch(sess, "", "*", "", "", "", "", False)
        ' Any client in the database may be chosen; with no clients the search still gives row 0.
        Dim randomRow As Integer = rnd.Next(0, AllClientsDoc("Rows").GetKnownArrayAsList.Count)

        Dim MapClientPK As String = Doc.RowValFromColName(AllClientsDoc, "MapClientPK", randomRow).Rval.GetKnownString
        Dim ClientPK As String = Doc.RowValFromColName(AllClientsDoc, "ClientPK", randomRow).Rval.GetKnownString

        Dim DemographicDoc As Dictionary(Of String, ezjson.JSONValue) = Client.clientPersonalInfo(sess, ClientPK, MapClientPK, False)

        'Start putting together string for writing file
        Dim info As String = "*** CLIENT INFO ***" & vbCrLf
        info += "--------------------------" & vbCrLf
        info += "Demographic information" & vbCrLf
        info += "* First Name: " & Doc.RowValFromColName(DemographicDoc, "firstName", 0).Rval.GetKnownString & vbCrLf
        info += "* Middle Name: " & Doc.RowValFromColName(DemographicDoc, "middleName", 0).Rval.GetKnownString & vbCrLf
        info += "* Last Name: " & Doc.RowValFromColName(DemographicDoc, "lastName", 0).Rval.GetKnownString & vbCrLf
        info += "* Preferred Name: " & Doc.RowValFromColName(DemographicDoc, "preferredName", 0).Rval.GetKnownString & vbCrLf
        info += "* Language: " & Doc.RowValFromColName(DemographicDoc, "language", 0).Rval.GetKnownString & vbCrLf
        info += "* Gender: " & Doc.RowValFromColName(DemographicDoc, "gender", 0).Rval.GetKnownString & vbCrLf
        info += "* Date of Birth: " & Doc.RowValFromColName(DemographicDoc, "dob", 0).Rval.GetKnownString & vbCrLf
        info += vbCrLf

        Dim ServicesDoc As Dictionary(Of String, ezjson.JSONValue) = Service.ClientServices(sess, ClientPK)

        ' If client has services 
        If ServicesDoc.ContainsKey("Rows") AndAlso ServicesDoc("Rows").GetKnownArrayAsList.Count <> 0 Then
            Dim servRow As Integer = rnd.Next(0, ServicesDoc("Rows").GetKnownArrayAsList.Count)
            info += "Service information" & vbCrLf
            info += "* Service name: " & Doc.RowValFromColName(ServicesDoc, "Subservice", servRow).Rval.GetKnownString & vbCrLf
            info += "* Date of service: " & Doc.RowValFromColName(ServicesDoc, "ServiceDate", servRow).Rval.GetKnownString & vbCrLf
            info += "* Contract: " & Doc.RowValFromColName(ServicesDoc, "Contract", servRow).Rval.GetKnownString & vbCrLf
            info += "* Units: " & Doc.RowValFromColName(ServicesDoc, "Units", servRow).Rval.GetKnownDouble.ToString & vbCrLf
            info += "* Price: " & Doc.RowValFromColName(ServicesDoc, "Price", servRow).Rval.GetKnownString & vbCrLf
            info += "* Total: " & Doc.RowValFromColName(ServicesDoc, "Total", servRow).Rval.GetKnownString & vbCrLf
            info += "* Amount Received: " & Doc.RowValFromColName(ServicesDoc, "Amount Received", servRow).Rval.GetKnownString & vbCrLf
            info += vbCrLf
        End If

        ' Check for Lab History
        Dim labDoc As Dictionary(Of String, ezjson.JSONValue) = Lab.getLabHistory(sess, ClientPK)

        ' If client has labs 
        If labDoc.ContainsKey("Rows") AndAlso labDoc("Rows").GetKnownArrayAsList.Count <> 0 Then
            Dim labRow As Integer = rnd.Next(0, labDoc("Rows").GetKnownArrayAsList.Count)
            info += "Lab information" & vbCrLf
            info += "* Test name: " & Doc.RowValFromColName(labDoc, "tst_df_test_name", labRow).Rval.GetKnownString & vbCrLf
            info += "* Test operator: " & Doc.RowValFromColName(labDoc, "tst_operator", labRow).Rval.GetKnownString & vbCrLf
            info += "* Test result: " & Doc.RowValFromColName(labDoc, "tst_quantitative_result", labRow).Rval.GetKnownString & vbCrLf
            info += "* Assay: " & Doc.RowValFromColName(labDoc, "ass_label", labRow).Rval.GetKnownString & vbCrLf
            info += "* Provider: " & Doc.RowValFromColName(labDoc, "dmn_name", labRow).Rval.GetKnownString & vbCrLf
            info += "* Comment: " & Doc.RowValFromColName(labDoc, "tst_comment", labRow).Rval.GetKnownString & vbCrLf
            info += vbCrLf
        End If

        ' Check for Screening Lab History
        Dim screeningLabDoc As Dictionary(Of String, ezjson.JSONValue) = ScreeningLab.getScreeningLabHistory(sess, ClientPK)

        ' If client has screening labs 
        If screeningLabDoc.ContainsKey("Rows") AndAlso screeningLabDoc("Rows").GetKnownArrayAsList.Count <> 0 Then

            Dim screeningLabRow As Integer = rnd.Next(0, screeningLabDoc("Rows").GetKnownArrayAsList.Count)
            info += "Screening Lab information" & vbCrLf
            info += "* Test name: " & Doc.RowValFromColName(screeningLabDoc, "tst_df_test_name", screeningLabRow).Rval.GetKnownString & vbCrLf
            info += "* Treatment: " & Doc.RowValFromColName(screeningLabDoc, "act_name", screeningLabRow).Rval.GetKnownString & vbCrLf
            info += "* Comment: " & Doc.RowValFromColName(screeningLabDoc, "tst_comment", screeningLabRow).Rval.GetKnownString & vbCrLf
            info += "* Provider: " & Doc.RowValFromColName(screeningLabDoc, "dmn_name", screeningLabRow).Rval.GetKnownString & vbCrLf
            info += vbCrLf
        End If

        ' Check for Screening History
        Dim screeningDoc As Dictionary(Of String, ezjson.JSONValue) = Screening.getScreeningHistory(sess, ClientPK)

        ' If client has screening 
        If screeningDoc.ContainsKey("Rows") AndAlso screeningDoc("Rows").GetKnownArrayAsList.Count <> 0 Then
            Dim screeningRow As Integer = rnd.Next(0, screeningDoc("Rows").GetKnownArrayAsList.Count)

            info += "Screening information" & vbCrLf
            info += "* Test name: " & Doc.RowValFromColName(screeningDoc, "tst_df_test_name", screeningRow).Rval.GetKnownString & vbCrLf
            info += "* Test score: " & Doc.RowValFromColName(screeningDoc, "tst_score", screeningRow).Rval.GetKnownDouble.ToString & vbCrLf
            info += "* Qualitative Result: " & Doc.RowValFromColName(screeningDoc, "qlt_ts_name", screeningRow).Rval.GetKnownString & vbCrLf
            info += "* Treatment: " & Doc.RowValFromColName(screeningDoc, "act_name", screeningRow).Rval.GetKnownString & vbCrLf
            info += "* Comment: " & Doc.RowValFromColName(screeningDoc, "tst_comment", screeningRow).Rval.GetKnownString & vbCrLf
            info += "* Provider: " & Doc.RowValFromColName(screeningDoc, "dmn_name", screeningRow).Rval.GetKnownString & vbCrLf
            info += vbCrLf
        End If

        'Check for Medication History
        Dim medicationDoc As Dictionary(Of String, ezjson.JSONValue) = Medication.getMedicationHistory(sess, ClientPK)

        ' If client has medications 
        If medicationDoc.ContainsKey("Rows") AndAlso medicationDoc("Rows").GetKnownArrayAsList.Count <> 0 Then
            Dim medRow As Integer = rnd.Next(0, medicationDoc("Rows").GetKnownArrayAsList.Count)

            info += "Medication information" & vbCrLf
            info += "* Medication name: " & Doc.RowValFromColName(medicationDoc, "Name", medRow).Rval.GetKnownString & vbCrLf
            info += "* Abbreviation: " & Doc.RowValFromColName(medicationDoc, "Abbreviation", medRow).Rval.GetKnownString & vbCrLf
            info += "* Form: " & Doc.RowValFromColName(medicationDoc, "pd_md_frm_label", medRow).Rval.GetKnownString & vbCrLf
            info += "* Units: " & Doc.RowValFromColName(medicationDoc, "mdc_units", medRow).Rval.GetKnownDouble.ToString & vbCrLf
            info += "* Strength: " & Doc.RowValFromColName(medicationDoc, "mdc_strength", medRow).Rval.GetKnownDouble.ToString & vbCrLf
            info += "* Dose: " & Doc.RowValFromColName(medicationDoc, "mdc_dose", medRow).Rval.GetKnownDouble.ToString & vbCrLf
            info += "* Frequency: " & Doc.RowValFromColName(medicationDoc, "frq_label", medRow).Rval.GetKnownString & vbCrLf
            info += "* Total Dose: " & Doc.RowValFromColName(medicationDoc, "mdc_total_dose", medRow).Rval.getValueAsObject.ToString & vbCrLf
            info += "* Med ICD10: " & Doc.RowValFromColName(medicationDoc, "MedICD10", medRow).Rval.GetKnownString & vbCrLf
            info += "* Indication: " & Doc.RowValFromColName(medicationDoc, "ind_label", medRow).Rval.GetKnownString & vbCrLf
            info += "* Prophylaxis: " & Doc.RowValFromColName(medicationDoc, "prp_label", medRow).Rval.GetKnownString & vbCrLf
            info += "* Start Date: " & Doc.RowValFromColName(medicationDoc, "mdc_start_date", medRow).Rval.GetKnownString & vbCrLf
            info += "* End Date: " & Doc.RowValFromColName(medicationDoc, "mdc_end_date", medRow).Rval.GetKnownString & vbCrLf
            info += "* Discontinue Reason: " & Doc.RowValFromColName(medicationDoc, "dsc_rs_label", medRow).Rval.GetKnownString & vbCrLf
            info += "* Comment: " & Doc.RowValFromColName(medicationDoc, "mdc_comment", medRow).Rval.GetKnownString & vbCrLf
            info += "* Instructions: " & Doc.RowValFromColName(medicationDoc, "mdc_instructions", medRow).Rval.GetKnownString & vbCrLf
            info += "* Provider: " & Doc.RowValFromColName(medicationDoc, "dmn_name", medRow).Rval.GetKnownString & vbCrLf
            info += vbCrLf

        End If

        ' Check for Referral History
        Dim referralDoc As Dictionary(Of String, ezjson.JSONValue) = Referral.getClientReferralList(sess, ClientPK)

        ' If client has referrals
        If referralDoc.ContainsKey("Rows") AndAlso referralDoc("Rows").GetKnownArrayAsList.Count <> 0 Then
            Dim referralRow As Integer = rnd.Next(0, referralDoc("Rows").GetKnownArrayAsList.Count)

            info += "Referral information" & vbCrLf
            info += "* Direction: " & Doc.RowValFromColName(referralDoc, "direction", referralRow).Rval.GetKnownString & vbCrLf
            info += "* Referral Date: " & Doc.RowValFromColName(referralDoc, "rfr_date_referred", referralRow).Rval.GetKnownString & vbCrLf
            info += "* From Provider: " & Doc.RowValFromColName(referralDoc, "from_domain", referralRow).Rval.GetKnownString & vbCrLf
            info += "* To Provider: " & Doc.RowValFromColName(referralDoc, "to_domain", referralRow).Rval.GetKnownString & vbCrLf
            info += "* Service Category: " & Doc.RowValFromColName(referralDoc, "srv_ct_label", referralRow).Rval.GetKnownString & vbCrLf
            info += "* Status: " & Doc.RowValFromColName(referralDoc, "rfr_st_label", referralRow).Rval.GetKnownString & vbCrLf
            info += "* Complete Date: " & Doc.RowValFromColName(referralDoc, "rfr_date_received", referralRow).Rval.GetKnownString & vbCrLf
            info += "* Class: " & Doc.RowValFromColName(referralDoc, "rfr_cl_label", referralRow).Rval.GetKnownString & vbCrLf
            info += "* Comments: " & Doc.RowValFromColName(referralDoc, "rfr_comment", referralRow).Rval.GetKnownString & vbCrLf
            info += "* Referral Type: " & Doc.RowValFromColName(referralDoc, "rfr_tp_label", referralRow).Rval.GetKnownString & vbCrLf
            info += "* Silent: " & Doc.RowValFromColName(referralDoc, "rfr_is_silent", referralRow).Rval.GetKnownBoolean.ToString & vbCrLf
            info += vbCrLf
        End If

        ' Check for Annual Screenings
        Dim AnnualScreeningDoc As Dictionary(Of String, ezjson.JSONValue) = AnnualScreening.getAnnualScreeningHistory(sess, ClientPK)

        ' If client has annual screenings 
        If AnnualScreeningDoc.ContainsKey("Rows") AndAlso AnnualScreeningDoc("Rows").GetKnownArrayAsList.Count <> 0 Then

            Dim annualScreeningRow As Integer = rnd.Next(0, AnnualScreeningDoc("Rows").GetKnownArrayAsList.Count)
            info += "Annual Screening information" & vbCrLf
            info += "* Screening Date: " & Doc.RowValFromColName(AnnualScreeningDoc, "Date", annualScreeningRow).Rval.GetKnownString & vbCrLf
            info += "* Screening Type: " & Doc.RowValFromColName(AnnualScreeningDoc, "tst_df_test_name", annualScreeningRow).Rval.GetKnownString & vbCrLf
            info += "* Result: " & Doc.RowValFromColName(AnnualScreeningDoc, "qlt_ts_name", annualScreeningRow).Rval.GetKnownString & vbCrLf
            info += "* Counseled By: " & Doc.RowValFromColName(AnnualScreeningDoc, "act_name", annualScreeningRow).Rval.GetKnownString & vbCrLf
            info += vbCrLf
        End If

        ' Check for Insurance Assessment History
        Dim InsuranceAssessmentDoc As Dictionary(Of String, ezjson.JSONValue) = InsuranceAssessment.getInsuranceAssessmentHistory(sess, ClientPK)

        ' If client has annual insurance assessments 
        If InsuranceAssessmentDoc.ContainsKey("Rows") AndAlso InsuranceAssessmentDoc("Rows").GetKnownArrayAsList.Count <> 0 Then

            Dim insuranceAssessmentRow As Integer = rnd.Next(0, InsuranceAssessmentDoc("Rows").GetKnownArrayAsList.Count)
            info += "Annual Insurance Assessment information" & vbCrLf
            info += "* Date: " & Doc.RowValFromColName(InsuranceAssessmentDoc, "ins_as_date", insuranceAssessmentRow).Rval.GetKnownString & vbCrLf
            info += "* Primary Insurance: " & Doc.RowValFromColName(InsuranceAssessmentDoc, "ins_tp_label", insuranceAssessmentRow).Rval.GetKnownString & vbCrLf
            info += "* Secondary Insurance: " & Doc.RowValFromColName(InsuranceAssessmentDoc, "otherinsurancetext", insuranceAssessmentRow).Rval.GetKnownString & vbCrLf
            info += "* Client is in high risk insurance pool: " & Doc.RowValFromColName(InsuranceAssessmentDoc, "ins_as_high_risk_pool", insuranceAssessmentRow).Rval.GetKnownBoolean.ToString & vbCrLf
            info += vbCrLf
        End If

        ' Check for Poverty Level History
        Dim PovertyLevelDoc As Dictionary(Of String, ezjson.JSONValue) = PovertyLevel.getPovertyLevelHistory(sess, ClientPK)

        ' If client has poverty level records 
        If PovertyLevelDoc.ContainsKey("Rows") AndAlso PovertyLevelDoc("Rows").GetKnownArrayAsList.Count <> 0 Then

            Dim PovertyLevelRow As Integer = rnd.Next(0, PovertyLevelDoc("Rows").GetKnownArrayAsList.Count)
            info += "Poverty Level information" & vbCrLf
            info += "* Date: " & Doc.RowValFromColName(PovertyLevelDoc, "pvr_lv_date", PovertyLevelRow).Rval.GetKnownString & vbCrLf
            info += "* Household size: " & Doc.RowValFromColName(PovertyLevelDoc, "pvr_lv_household_size", PovertyLevelRow).Rval.GetKnownDouble.ToString & vbCrLf
            info += "* Household income: " & Doc.RowValFromColName(PovertyLevelDoc, "pvr_lv_household_income", PovertyLevelRow).Rval.GetKnownString & vbCrLf
            info += "* Individual income: " & Doc.RowValFromColName(PovertyLevelDoc, "pvr_lv_individual_income", PovertyLevelRow).Rval.GetKnownString & vbCrLf
            info += "* Federal Poverty Level: " & Doc.RowValFromColName(PovertyLevelDoc, "PovertyLevel", PovertyLevelRow).Rval.GetKnownString & vbCrLf
            info += vbCrLf
        End If

        'Check for Annual Custom History
        Dim customDoc As Dictionary(Of String, ezjson.JSONValue) = CustomFields.GetClientAnnualCustomHistory(sess, ClientPK)

        ' If client has annual custom records 
        If customDoc.ContainsKey("Rows") AndAlso customDoc("Rows").GetKnownArrayAsList.Count <> 0 Then

            Dim customRow As Integer = rnd.Next(0, customDoc("Rows").GetKnownArrayAsList.Count)

            ' Prints every column the server returns, each labelled with its description, so the
            ' report's fields follow the server's column list rather than a fixed set.
            Dim colList As List(Of ezjson.JSONValue) = customDoc("Columns").GetKnownArrayAsList
            info += "Annual Custom information" & vbCrLf

            For Each col As ezjson.JSONValue In colList
                Dim colDict As Dictionary(Of String, ezjson.JSONValue) = col.GetKnownObjectAsDictionary
                info += "* " & colDict("columnDescription").GetKnownString & ": "
                info += Doc.RowValFromColName(customDoc, colDict("columnName").GetKnownString, customRow).Rval.getValueAsObject.ToString
                info += vbCrLf
            Next
            info += vbCrLf
        End If

        'Check for Annual Review quarter 1 Custom History
        Dim annualReviewDoc As Dictionary(Of String, ezjson.JSONValue) = AnnualReviewQuarter.getAnnualReviewQuarterHistory(sess, ClientPK, 1)

        ' If client has annual review records 
        If annualReviewDoc.ContainsKey("Rows") AndAlso annualReviewDoc("Rows").GetKnownArrayAsList.Count <> 0 Then

            ' Only quarter 1 is requested above; other quarters need their own call.
            Dim annualReviewRow1 As Integer = rnd.Next(0, annualReviewDoc("Rows").GetKnownArrayAsList.Count)

            Dim colList As List(Of ezjson.JSONValue) = annualReviewDoc("Columns").GetKnownArrayAsList
            info += "Annual Review Quarter 1 information" & vbCrLf

            For Each col As ezjson.JSONValue In colList
                Dim colDict As Dictionary(Of String, ezjson.JSONValue) = col.GetKnownObjectAsDictionary
                info += "* " & colDict("columnDescription").GetKnownString & ": "
                info += Doc.RowValFromColName(annualReviewDoc, colDict("columnName").GetKnownString, annualReviewRow1).Rval.getValueAsObject.ToString
                info += vbCrLf
            Next
            info += vbCrLf
        End If

        ' Custom tab number
        Dim customTab = 1

        ' Get custom tab, Columns section, loop through each column and retrieve value for row 0 in Rows
        Dim tabInformation As Dictionary(Of String, ezjson.JSONValue) = CustomFields.getCustomClientTab(sess, MapClientPK, customTab)
        ' Unlike the history sections, the tab is read at row 0 with no check on Rows, so this
        ' expects the tab to return one row for every client.
        Dim tabColumnList As List(Of ezjson.JSONValue) = tabInformation("Columns").GetKnownArrayAsList
        info += "Custom Tab information" & vbCrLf
        For Each col As ezjson.JSONValue In tabColumnList
            Dim colDict As Dictionary(Of String, ezjson.JSONValue) = col.GetKnownObjectAsDictionary
            info += "* " & colDict("columnDescription").GetKnownString & ": "
            info += Doc.RowValFromColName(tabInformation, colDict("columnName").GetKnownString, 0).Rval.getValueAsObject.ToString
            info += vbCrLf
        Next
        info += vbCrLf

        ' False overwrites the previous run's report instead of appending to it.
        My.Computer.FileSystem.WriteAllText("C:\clientInfoLog.txt", info, False)

    End Sub

    ' Create list of all Attachment custom tab fields using the columnName. 
    Public Sub GetAttachmentCustomTabFileForClient(ByVal sess As CwApiSession)
        Dim rng As New Random

        ' This section picks a random client. It relies on clientSearch, 
        ' it searches by keywords within all fields and if it finds a match, it will return it.
        ' Change the FirstName and LastName field to something that will be returned by your database. 
        ' Change this if there is no Attachment field for a Custom Tab. There may be another way to retrieve a list of Attachments
        ' Change this if you want to use another custom tab. 
        ' Change this if you want to select one file and download, instead of randomly picking one.
        ' Lastly, change the download location so you can find the downloaded file(s). 
        ' Create list of all Attachment custom tab fields using the columnName. Then pick random Attachment column name. 
        ' Use MapClientPK and columnName to get full list of attachements for selected Custom Tab.
        Dim clientDoc As Dictionary(Of String, ezjson.JSONValue) = Client.clientSearch(sess, "Jane", "Sample", "", "", "", "", False)
        ' The search is for a fixed name, and when nothing matches, Next(0, 0) still returns row
        ' 0, so the database must hold a matching client.
        Dim clientRow As Integer = rng.Next(0, clientDoc("Rows").GetKnownArrayAsList.Count)
        Dim MapClientPK As String = Doc.RowValFromColName(clientDoc, "MapClientPK", clientRow).Rval.GetKnownString

        Dim customTabDoc As Dictionary(Of String, ezjson.JSONValue) = CustomFields.getCustomClientTab(sess, MapClientPK, 1)
        Dim attachmentColList As List(Of String) = AttachmentColNames(customTabDoc)

        'Handle if there are no attachments
        If attachmentColList.Count = 0 Then
            Exit Sub
        End If

        Dim attachmentCol As String = attachmentColList(rng.Next(0, attachmentColList.Count))
        ' Reads row 0 of the tab; the value found there is the key that getAttachmentList uses to
        ' list that field's files.
        Dim attachmentColFKValue As String = Doc.RowValFromColName(customTabDoc, attachmentCol, 0).Rval.GetKnownString

        ' Return list of attachments for a Custom Tab.
        Dim attachments As Dictionary(Of String, ezjson.JSONValue) = CustomFields.getAttachmentList(sess, attachmentColFKValue)

        ' If there are attachments, pick a random one, get its file name and file type and download it
        If attachments.ContainsKey("Rows") AndAlso attachments("Rows").GetKnownArrayAsList.Count <> 0 Then
            Dim attRow As Integer = rng.Next(0, attachments("Rows").GetKnownArrayAsList.Count)

            Dim attachmentPk As String = Doc.RowValFromColName(attachments, "att_pk", attRow).Rval.GetKnownString
            Dim filename As String = Doc.RowValFromColName(attachments, "att_file_name", attRow).Rval.GetKnownString
            Dim fileType As String = Doc.RowValFromColName(attachments, "att_file_type", attRow).Rval.GetKnownString
            ' Adds the dot only when it is missing, so "pdf" and ".pdf" both save as ".pdf"; an
            ' empty type leaves the name ending in a lone ".".
            If fileType.StartsWith(".") = False Then fileType = "." & fileType

            Dim attDownload As CwApi.CwFileStream = CustomFields.getAttachmentFileStream(sess, attachmentPk)

            ' Save to a specific path. The file is saved with the name provided in the att_file_name column. 
            ' (the att_file_type field may not come with a "." so it is added when saving the file.) 
            Dim downloadDir As String = System.IO.Path.GetFullPath("C:\")
            ' Example: att_file_name "report" and att_file_type "pdf" give "C:\report.pdf".
            Dim targetPath As String = System.IO.Path.GetFullPath(System.IO.Path.Combine(downloadDir, filename & fileType))
            ' The server supplies the file name, so a name that is rooted or climbs with ".." can
            ' resolve outside the download folder; the full path must sit directly in downloadDir,
            ' and a name that lands in a subfolder is rejected as well.
            If Not String.Equals(System.IO.Path.GetDirectoryName(targetPath), downloadDir, StringComparison.OrdinalIgnoreCase) Then
                Throw New InvalidOperationException("Attachment file name does not resolve to a file in the download folder: " & filename & fileType)
            End If
            attDownload.saveToFile(targetPath)

        End If
    End Sub

    Public Function AttachmentColNames(ByVal customTabDoc As Dictionary(Of String, ezjson.JSONValue)) As List(Of String)
        Dim colNames As New List(Of String)

        Dim colList As List(Of ezjson.JSONValue) = customTabDoc("Columns").GetKnownArrayAsList
        For Each col As ezjson.JSONValue In colList
            Dim colDict As Dictionary(Of String, ezjson.JSONValue) = col.GetKnownObjectAsDictionary
            ' Every column must carry an AdditionalData object; a column without one raises
            ' KeyNotFoundException from the dictionary indexer.
            Dim addtData As Dictionary(Of String, ezjson.JSONValue) = colDict("AdditionalData").GetKnownObjectAsDictionary

            ' A column counts as an attachment field only when both Driver and Request match. Its
            ' name is taken from AdditionalData, not from the column itself.
            If addtData.ContainsKey("Driver") AndAlso addtData("Driver").GetKnownString = "AttachmentInfo" AndAlso addtData.ContainsKey("Request") AndAlso addtData("Request").GetKnownString = "ATT_Attachment_List" Then
                colNames.Add(addtData("columnName").GetKnownString)
            End If
        Next

        Return colNames
    End Function

    Public Sub AddLabsForExistingClients(ByVal sess As CwApiSession)
        ' 500,000 labs is the target: 50,000 batches of ten.
        Dim maxLabs As Integer = CInt(5E5)
        Dim rnd As Random = New Random

        Dim clients As Dictionary(Of String, ezjson.JSONValue) = CwApi.Client.clientSearch(sess, "", "*", "", "", "", "", False)

        ' One Try wraps the whole loop, so the first failing addLab ends every remaining batch,
        ' and the exception is dropped, so the method still returns normally.
        Try
            ' maxLabs / 10 is a Double (50000.0), and the bounds are inclusive, so the upper bound
            ' is one less: 50,000 batches, which is 500,000 labs in total.
            For j As Integer = 0 To maxLabs / 10 - 1
                ' Random.Next(0, 0) returns 0, so an empty search still asks for row 0; this needs
                ' the search to return at least one client.
                Dim row As Integer = rnd.Next(0, clients("Rows").GetKnownArrayAsList.Count)
                Dim clientId As String = CwApi.Doc.RowValFromColName(clients, "ClientPK", row).Rval.GetKnownString
                Dim assayId As String = "FFFFFFFF-0000-0000-0000-000000000002"

                ' The upper bound is exclusive, giving 1 to 1198, and the same value is used for
                ' all ten labs of one client.
                Dim num As Integer = rnd.Next(1, 1199)
                For i As Integer = 1 To 10
                    CwApi.Lab.addLab(sess, clientId, RandomDate(rnd), assayId, "=", num, "Viral Load added", "")

                    Console.WriteLine("Viral Load added for client: " & clientId)
                    ' Waits 100 ms after each lab, so a full run takes at least 50,000 seconds
                    ' even when every call returns at once.
                    Thread.Sleep(100)
                Next
            Next
        Catch ex As Exception
            Dim tt As Integer = Integer.MaxValue
        End Try
    End Sub

    Public Sub RunAddTenThousandClients(sess As CwApiSession)

        ' The file is read from the program's own folder. Each value must be an object with
        ' firstName, middleName, lastName, gender and dob.
        Dim path As String = System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "test_clients.json")
        Dim jsonText As String = My.Computer.FileSystem.ReadAllText(path)
        Dim clientList As Dictionary(Of String, ezjson.JSONValue) = (New ezjson.JSONStreamer).ReadJSONData(jsonText)

        Dim rnd As New Random

        ' Each top-level key of the file is one client. A failure for one client, whether a
        ' missing field, an unmapped gender or a failed addClient, skips only that client and the
        ' loop goes on.
        For Each nextK In clientList.Keys
            Dim clientData As Dictionary(Of String, ezjson.JSONValue) = clientList(nextK).GetKnownObjectAsDictionary
            ' A fresh key per client means running this again adds every client a second time
            ' instead of matching existing records.
            Dim newClientPK As String = Guid.NewGuid.ToString
            Try
                ' Prints the name as "First M. Last", with ". " after the middle name even when it
                ' is empty.
                Console.WriteLine("Adding client " & nextK & ": " & clientData("firstName").GetKnownString & " " & clientData("middleName").GetKnownString & ". " & clientData("lastName").GetKnownString)
                Client.addClient(sess, newClientPK, clientData("firstName").GetKnownString, clientData("middleName").GetKnownString, clientData("lastName").GetKnownString, GenderRFK(clientData("gender").GetKnownString), clientData("dob").GetKnownString, False, False)
            Catch ex As Exception
                Dim s As String = ""
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Returns a date between 1990 and 2019, with the day capped at 28 so that every month,
    ''' February included, is valid.
    ''' </summary>
    Public Function RandomDate(ByVal dice As Random) As Date
        Dim month As Integer = dice.Next(1, 13)
        Dim day As Integer = dice.Next(1, 29)
        Dim year As Integer = dice.Next(1990, 2020)
        Dim dob As String = CStr(month) & "-" & CStr(day) & "-" & CStr(year)
        ' The invariant culture reads this month-first string such as "3-14-2005" whatever the
        ' current culture is.
        Return Date.Parse(dob, Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Maps a gender label from the client file to the code that addClient takes; the comparison
    ''' ignores case, and the codes are not in label order.
    ''' </summary>
    Public Function GenderRFK(ByVal genderLabel As String) As String
        Select Case genderLabel.ToLower
            Case "male"
                Return "1"
            Case "female"
                Return "2"
            Case "transgender other"
                Return "3"
            Case "refused to report"
                Return "6"
            Case "unknown"
                Return "9"
            Case "transgender mtf"
                Return "4"
            Case "transgender ftm"
                Return "5"
            Case Else
                ' In RunAddTenThousandClients this is caught, so a client with an unmapped label
                ' is skipped, not loaded.
                Throw New Exception("Unknown gender label found: " & genderLabel)
        End Select
    End Function

    Public Sub RunAddAndDeleteClientDemo(sess As CwApiSession)
        Dim newClientPK As String = Guid.NewGuid.ToString
        ' Gender "1" is the code that GenderRFK gives for "male". If any later step throws, this
        ' client and its lab stay in the database.
        Client.addClient(sess, newClientPK, "Fake", "", "Client", "1", "8/29/2005", False, False)
        Console.WriteLine("Fake Client Added")

        'Sections for doc retrievals and manipulation have been left small on purpose.
        Lab.addLab(sess, newClientPK, Date.Today, "FFFFFFFF-0000-0000-0000-000000000001", "=", 200, "CD4 Count added", "")
        Console.WriteLine("CD4 Count added to Fake Client.")

        Dim labRetrieval As Dictionary(Of String, ezjson.JSONValue) = Lab.getLabHistory(sess, newClientPK)
        Console.WriteLine("Lab History retrieved for Fake Client.")

        'Reference Documentation and Program Documentation for usage of fields returned in a doc. 
        Console.WriteLine("Lab History Columns:")
        Console.WriteLine(Doc.columnInformation(labRetrieval))

        'Using a function with a ColumnName
        Dim labTestPk As String = Doc.RowValFromColName(labRetrieval, "tst_pk", 0).Rval.GetKnownString

        ' The client was created above, so its history holds only the lab just added, and row 0 is
        ' that lab. The deletes run in the reverse order of creation.
        Lab.deleteLab(sess, labTestPk)
        Console.WriteLine("Lab Deleted")

        Client.deleteClient(sess, newClientPK)
        Console.WriteLine("Client Deleted")

        Session.Logout(sess)

        'Example message at end of Program

        Console.WriteLine("Done. Press <Enter> exit.")
        ' Keeps the console window open until Enter is pressed.
        Console.ReadLine()

    End Sub

End Module
