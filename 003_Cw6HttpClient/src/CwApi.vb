Imports System.IO
Imports System.Net.Http
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports ezjson

' The API calls of the records server. Each builds a jParameterList, posts it through
' CwApiClient.GetDoc or SaveDoc and returns the document of the reply. A document is a JSON
' object with "Columns" (columnName, columnDescription, AdditionalData) and "Rows" (one object
' per row, keyed by column name).
Namespace CwApi

    ''' <summary>
    ''' Builds the jParameterList that every call sends: {"T&gt;": "jParameterList", "params":
    ''' {...}}. Params always holds requestedDocumentID and SessionToken plus the call's own named
    ''' values.
    ''' </summary>
    Public Class ParamList
        Public Shared Function NewParamList(sess As CwApiSession, documentId As String) As Dictionary(Of String, JSONValue)
            Dim params As New Dictionary(Of String, JSONValue)
            params("requestedDocumentID") = New JSONValue(documentId)
            ' The token is read from the session when the list is built. Calls made before a
            ' login, such as the Domain_List lookup in Session.Login, therefore send whatever
            ' token the session holds then.
            params("SessionToken") = New JSONValue(sess.SessionToken)
            Dim list As New Dictionary(Of String, JSONValue)
            list("T>") = New JSONValue("jParameterList")
            list("params") = New JSONValue(params)
            Return list
        End Function

        Public Shared Sub SetParam(list As Dictionary(Of String, JSONValue), name As String, value As JSONValue)
            ' Writes into the nested params object. A name already present is overwritten, so a
            ' later pair with the same name wins.
            list("params").GetKnownObjectAsDictionary()(name) = value
        End Sub

        ''' <summary>Wraps a jParameterList into the ApiRequest document that is posted.</summary>
        Public Shared Function PackageApiRequest(list As Dictionary(Of String, JSONValue)) As String
            Dim request As New Dictionary(Of String, JSONValue)
            request("T>") = New JSONValue("ApiRequest")
            request("request") = New JSONValue(list)
            ' The result is {"T>": "ApiRequest", "request": <list>} encoded to a JSON string,
            ' ready to post as the body.
            Return JSON.EncodeToStr(request)
        End Function

        ''' <summary>A parameter list from name, value pairs; values become JSON values.</summary>
        Friend Shared Function Make(sess As CwApiSession, documentId As String, namesAndValues As Object()) As Dictionary(Of String, JSONValue)
            Dim list As Dictionary(Of String, JSONValue) = NewParamList(sess, documentId)
            ' Names and values alternate: {"ClientPK", "42", "Quarter", 3} sets ClientPK to "42"
            ' and Quarter to 3.0. The array needs an even length, since an odd one reads past its
            ' end at i + 1. An empty array adds nothing.
            For i As Integer = 0 To namesAndValues.Length - 1 Step 2
                SetParam(list, namesAndValues(i), ToJSON(namesAndValues(i + 1)))
            Next
            Return list
        End Function

        ''' <summary>
        ''' The order of the tests matters. Boolean and Date are caught before the final CDbl, which
        ''' would turn True into -1 and cannot convert a Date. Strings also stay strings, so "007"
        ''' is not sent as 7.
        ''' </summary>
        Friend Shared Function ToJSON(value As Object) As JSONValue
            If TypeOf value Is JSONValue Then Return value
            ' Nothing becomes a JSONValue built from a null string, the same form
            ' RowValFromColName uses for a missing value.
            If value Is Nothing Then Return New JSONValue(CStr(Nothing))
            If TypeOf value Is Dictionary(Of String, JSONValue) Then Return New JSONValue(DirectCast(value, Dictionary(Of String, JSONValue)))
            If TypeOf value Is String Then Return New JSONValue(CStr(value))
            If TypeOf value Is Boolean Then Return New JSONValue(CBool(value))
            If TypeOf value Is Date Then Return New JSONValue(CDate(value))
            ' Any other value, such as an Integer quarter or tab, is sent as a Double. A value
            ' that cannot convert throws InvalidCastException.
            Return New JSONValue(CDbl(value))
        End Function

        Friend Shared Function GetDoc(sess As CwApiSession, documentId As String, ParamArray namesAndValues As Object()) As Dictionary(Of String, JSONValue)
            ' Builds the list for this session and hands it to the shared CwApiClient instance,
            ' returning the document it gives back.
            Return CwApiClient.Instance().GetDoc(sess, Make(sess, documentId, namesAndValues))
        End Function

        Friend Shared Function SaveDoc(sess As CwApiSession, documentId As String, ParamArray namesAndValues As Object()) As Dictionary(Of String, JSONValue)
            ' Same as GetDoc but through the client's SaveDoc. The add, update, delete, password
            ' and logout calls below use this path.
            Return CwApiClient.Instance().SaveDoc(sess, Make(sess, documentId, namesAndValues))
        End Function
    End Class

    Public Class Doc
        ''' <summary>The document of an ApiReply; an error reply throws with the server's message.</summary>
        Public Shared Function UnPackageApiReplyDoc(reply As String) As Dictionary(Of String, JSONValue)
            ' The reply text is parsed into its top-level object.
            Dim r As Dictionary(Of String, JSONValue) = (New JSONStreamer).ReadJSONData(reply)
            ' The error key is checked before doc, so a reply holding both throws with the
            ' server's message and its document is never read.
            Dim err As JSONRval = JSON.GetValueOf("error", r)
            If err.Found Then Throw New Exception(err.Rval.GetKnownString)
            Dim d As JSONRval = JSON.GetValueOf("doc", r)
            ' A reply with neither key also throws, so a missing document never passes silently to
            ' the caller.
            If Not d.Found Then Throw New Exception("The reply holds no document")
            Return d.Rval.GetKnownObjectAsDictionary()
        End Function

        Public Shared Function NumDocRows(doc As Dictionary(Of String, JSONValue)) As Integer
            Dim rows As JSONValue = Nothing
            ' A Nothing document, or one without Rows, counts as 0 rows, so
            ' CustReport.customReportExists returns False for it.
            If doc Is Nothing OrElse Not doc.TryGetValue("Rows", rows) Then Return 0
            Return rows.GetKnownArrayAsList().Count
        End Function

        ''' <summary>Not Found (with a null value) when the row or the column is missing.</summary>
        Public Shared Function RowValFromColName(doc As Dictionary(Of String, JSONValue), columnName As String, Optional row As Integer = 0) As JSONRval
            Dim v As JSONValue = Nothing
            ' The row bound is checked first and AndAlso stops there, so a row past the end never
            ' indexes the list. An existing row without the column also gives Not Found.
            If row < NumDocRows(doc) AndAlso doc("Rows").GetKnownArrayAsList()(row).GetKnownObjectAsDictionary().TryGetValue(columnName, v) Then
                Return New JSONRval(True, v)
            End If
            Return New JSONRval(False, New JSONValue(CStr(Nothing)))
        End Function

        Public Shared Sub SetRowValForColumn(doc As Dictionary(Of String, JSONValue), value As JSONValue, columnName As String, row As Integer)
            ' There is no bounds check, so the row must exist. The column is added to that row's
            ' object when absent and replaced when present.
            doc("Rows").GetKnownArrayAsList()(row).GetKnownObjectAsDictionary()(columnName) = value
        End Sub

        ''' <summary>One line per column: its name and its description.</summary>
        Public Shared Function columnInformation(doc As Dictionary(Of String, JSONValue)) As String
            Dim sb As New StringBuilder
            ' Each column object must hold columnName and columnDescription. A column named
            ' rfr_date with description D gives the line "rfr_date: D".
            For Each col As JSONValue In doc("Columns").GetKnownArrayAsList()
                Dim c As Dictionary(Of String, JSONValue) = col.GetKnownObjectAsDictionary()
                sb.AppendLine(c("columnName").GetKnownString() & ": " & c("columnDescription").GetKnownString())
            Next
            Return sb.ToString()
        End Function
    End Class

    Public Class Session
        Public Shared Sub Login(sess As CwApiSession, userName As String, password As String, provider As String)
            ' Logins without two-factor send an empty TwoFactorCode.
            Login(sess, userName, password, "", provider)
        End Sub

        ''' <summary>provider is a domain PK or a phrase of the domain's name.</summary>
        Public Shared Sub Login(sess As CwApiSession, userName As String, password As String, twoFactorCode As String, provider As String)
            ' Domain_List is fetched with the session as it stands, before any login, and the
            ' provider is resolved against it. When nothing matches, the method throws before the
            ' user's credentials are sent.
            Dim domainPK As String = CwApiClient.Instance().searchForDomainKeyOrPhrase(ParamList.GetDoc(sess, "Domain_List"), provider)
            If domainPK = "" Then Throw New Exception("No provider matches " & provider)
            ' Row 0 of the Login reply replaces the session's token, domain, user and version.
            FillSession(sess, ParamList.GetDoc(sess, "Login", "User", userName, "Password", password, "TwoFactorCode", twoFactorCode, "DomainPK", domainPK))
        End Sub

        Public Shared Sub APIWorkerLogin(sess As CwApiSession, userName As String, password As String, database As String)
            ' Names a database directly, so unlike Login it makes no Domain_List lookup.
            FillSession(sess, ParamList.GetDoc(sess, "API_Worker_Login", "User", userName, "Password", password, "Database", database))
        End Sub

        ''' <summary>
        ''' Signs a token (RS256) with the certificate's private key for clientId, with resourceId as
        ''' its audience and valid for the given minutes, keeps it in sess.AuthToken and logs in
        ''' through the session's OAuth address.
        ''' </summary>
        Public Shared Sub AzureADOauthLogin(sess As CwApiSession, clientId As String, minutes As Integer, certificate As X509Certificate2,
                                            resourceId As String, userName As String, domainPK As String)
            ' nbf is the issue time, and exp adds minutes * 60 seconds: issued at 1,000,000 with
            ' minutes = 5 gives exp 1,000,300. Both are passed as Doubles.
            Dim issued As Long = DateTimeOffset.UtcNow.ToUnixTimeSeconds()
            Dim header As New Dictionary(Of String, JSONValue) From {{"alg", New JSONValue("RS256")}, {"typ", New JSONValue("JWT")}}
            Dim claims As New Dictionary(Of String, JSONValue) From {
                {"iss", New JSONValue(clientId)}, {"sub", New JSONValue(clientId)}, {"aud", New JSONValue(resourceId)},
                {"nbf", New JSONValue(CDbl(issued))}, {"exp", New JSONValue(CDbl(issued + minutes * 60))}}
            ' The unsigned token is base64url(header) + "." + base64url(claims), each JSON-encoded
            ' and taken as UTF-8 bytes.
            Dim unsigned As String = Base64Url(Encoding.UTF8.GetBytes(JSON.EncodeToStr(header))) & "." & Base64Url(Encoding.UTF8.GetBytes(JSON.EncodeToStr(claims)))
            ' The certificate must carry an RSA private key, because GetRSAPrivateKey returns
            ' Nothing otherwise and this line throws. The signature covers the ASCII bytes of the
            ' unsigned token, which holds only base64url characters and a dot.
            Dim signature As Byte() = certificate.GetRSAPrivateKey().SignData(Encoding.ASCII.GetBytes(unsigned), HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1)
            ' Stored before the request is sent, so sess.AuthToken holds the token even when the
            ' login below fails.
            sess.AuthToken = New JSONValue(unsigned & "." & Base64Url(signature))

            ' Unlike the other calls, this one does not go through CwApiClient. The packaged
            ' request is posted through sess.Cln to sess.OauthUrl().
            Dim request As String = ParamList.PackageApiRequest(ParamList.Make(sess, "OAuth_Login", {"User", userName, "DomainPK", domainPK, "AuthToken", sess.AuthToken}))
            Dim post As Task(Of HttpResponseMessage) = sess.Cln.PostAsync(sess.OauthUrl(), New StringContent(request, Encoding.UTF8, "application/json"))
            ' Blocks on .Result twice, first for the response and then for its body. An error
            ' inside either task surfaces as an AggregateException, and an error reply throws from
            ' UnPackageApiReplyDoc.
            FillSession(sess, Doc.UnPackageApiReplyDoc(post.Result.Content.ReadAsStringAsync().Result))
        End Sub

        Public Shared Sub Logout(sess As CwApiSession)
            ' The reply is discarded and the session's fields are left as they are.
            ParamList.SaveDoc(sess, "Logout")
        End Sub

        Private Shared Function Base64Url(data As Byte()) As String
            ' Base64 without the trailing = padding, with + and / replaced by - and _, so
            ' "ab+/c==" becomes "ab-_c".
            Return Convert.ToBase64String(data).TrimEnd("="c).Replace("+"c, "-"c).Replace("/"c, "_"c)
        End Function

        Private Shared Sub FillSession(sess As CwApiSession, reply As Dictionary(Of String, JSONValue))
            ' Each field comes from row 0 of the reply. A missing column gives RowValFromColName's
            ' null-string value, so the lookup itself does not throw.
            sess.SessionToken = Doc.RowValFromColName(reply, "SessionToken").Rval.GetKnownString()
            sess.DomainPK = Doc.RowValFromColName(reply, "DomainPK").Rval.GetKnownString()
            sess.DomainName = Doc.RowValFromColName(reply, "DomainName").Rval.GetKnownString()
            sess.User = Doc.RowValFromColName(reply, "User").Rval.GetKnownString()
            sess.Version = Doc.RowValFromColName(reply, "Version").Rval.GetKnownString()
        End Sub
    End Class

    Public Class Client
        ''' <summary>Each text filter matches its field exactly, ignoring case; "" or "*" matches all.</summary>
        Public Shared Function clientSearch(sess As CwApiSession, firstName As String, lastName As String, middleName As String,
                                            dob As String, clientID As String, gender As String, includeDeleted As Boolean) As Dictionary(Of String, JSONValue)
            ' dob is sent as the string given, not converted to a JSON date, while includeDeleted
            ' goes as a Boolean.
            Return ParamList.GetDoc(sess, "Client_Search", "firstName", firstName, "lastName", lastName, "middleName", middleName,
                                    "dob", dob, "clientID", clientID, "gender", gender, "IncludeDeleted", includeDeleted)
        End Function

        Public Shared Function clientPersonalInfo(sess As CwApiSession, clientPK As String, mapClientPK As String, includeDeleted As Boolean) As Dictionary(Of String, JSONValue)
            Return ParamList.GetDoc(sess, "Client_Personal_Info", "ClientPK", clientPK, "MapClientPK", mapClientPK, "IncludeDeleted", includeDeleted)
        End Function

        Public Shared Function addClient(sess As CwApiSession, clientPK As String, firstName As String, middleName As String, lastName As String,
                                         genderCode As String, dob As String, isAnonymous As Boolean, isSharedClient As Boolean) As Dictionary(Of String, JSONValue)
            ' The parameter names sent differ from the argument names: genderCode is sent as
            ' genderKey and isSharedClient as IsShared.
            Return ParamList.SaveDoc(sess, "Client_Add", "ClientPK", clientPK, "firstName", firstName, "middleName", middleName, "lastName", lastName,
                                     "genderKey", genderCode, "dob", dob, "IsAnonymous", isAnonymous, "IsShared", isSharedClient)
        End Function

        Public Shared Function deleteClient(sess As CwApiSession, clientPK As String) As Dictionary(Of String, JSONValue)
            Return ParamList.SaveDoc(sess, "Client_Delete", "ClientPK", clientPK)
        End Function
    End Class

    Public Class Lab
        ''' <summary>
        ''' Like the one-call history classes below, this sends only ClientPK; the annual review
        ''' quarter call adds Quarter.
        ''' </summary>
        Public Shared Function getLabHistory(sess As CwApiSession, clientPK As String) As Dictionary(Of String, JSONValue)
            Return ParamList.GetDoc(sess, "Client_Lab_History", "ClientPK", clientPK)
        End Function

        Public Shared Function addLab(sess As CwApiSession, clientPK As String, labDate As Date, assayPK As String, labOperator As String,
                                      value As Double, comment As String, textResult As String) As Dictionary(Of String, JSONValue)
            ' labDate goes through ToJSON as a JSON date and value as a number. The parameters use
            ' tst_ names rather than the argument names.
            Return ParamList.SaveDoc(sess, "Lab_Add", "ClientPK", clientPK, "tst_date", labDate, "AssayPK", assayPK, "tst_operator", labOperator,
                                     "tst_quantitative_result", value, "tst_comment", comment, "tst_text_result", textResult)
        End Function

        Public Shared Function deleteLab(sess As CwApiSession, labPK As String) As Dictionary(Of String, JSONValue)
            Return ParamList.SaveDoc(sess, "Lab_Delete", "PK", labPK)
        End Function
    End Class

    Public Class Service
        Public Shared Function ClientServices(sess As CwApiSession, clientPK As String) As Dictionary(Of String, JSONValue)
            Return ParamList.GetDoc(sess, "Client_Services", "ClientPK", clientPK)
        End Function
    End Class

    Public Class ScreeningLab
        Public Shared Function getScreeningLabHistory(sess As CwApiSession, clientPK As String) As Dictionary(Of String, JSONValue)
            Return ParamList.GetDoc(sess, "Client_Screening_Lab_History", "ClientPK", clientPK)
        End Function
    End Class

    Public Class Screening
        Public Shared Function getScreeningHistory(sess As CwApiSession, clientPK As String) As Dictionary(Of String, JSONValue)
            Return ParamList.GetDoc(sess, "Client_Screening_History", "ClientPK", clientPK)
        End Function
    End Class

    Public Class Medication
        Public Shared Function getMedicationHistory(sess As CwApiSession, clientPK As String) As Dictionary(Of String, JSONValue)
            Return ParamList.GetDoc(sess, "Client_Medication_History", "ClientPK", clientPK)
        End Function
    End Class

    Public Class AnnualScreening
        Public Shared Function getAnnualScreeningHistory(sess As CwApiSession, clientPK As String) As Dictionary(Of String, JSONValue)
            Return ParamList.GetDoc(sess, "Client_Annual_Screening_History", "ClientPK", clientPK)
        End Function
    End Class

    Public Class InsuranceAssessment
        Public Shared Function getInsuranceAssessmentHistory(sess As CwApiSession, clientPK As String) As Dictionary(Of String, JSONValue)
            Return ParamList.GetDoc(sess, "Client_Insurance_Assessment_History", "ClientPK", clientPK)
        End Function
    End Class

    Public Class PovertyLevel
        Public Shared Function getPovertyLevelHistory(sess As CwApiSession, clientPK As String) As Dictionary(Of String, JSONValue)
            Return ParamList.GetDoc(sess, "Client_Poverty_Level_History", "ClientPK", clientPK)
        End Function
    End Class

    Public Class AnnualReviewQuarter
        Public Shared Function getAnnualReviewQuarterHistory(sess As CwApiSession, clientPK As String, quarter As Integer) As Dictionary(Of String, JSONValue)
            ' quarter is an Integer and so travels as a Double, with 3 sent as 3.0.
            Return ParamList.GetDoc(sess, "Client_Annual_Review_Quarter_History", "ClientPK", clientPK, "Quarter", quarter)
        End Function
    End Class

    Public Class Referral
        Public Shared Function getClientReferralList(sess As CwApiSession, clientPK As String) As Dictionary(Of String, JSONValue)
            Return ParamList.GetDoc(sess, "Client_Referral_List", "ClientPK", clientPK)
        End Function

        ''' <summary>An empty referral with its new PK.</summary>
        Public Shared Function emptyReferralPart1(sess As CwApiSession) As Dictionary(Of String, JSONValue)
            ' Sent with only the standard parameters. The reply is the empty referral that the
            ' values overload of addReferral fills.
            Return ParamList.GetDoc(sess, "Referral_Empty_Part1")
        End Function

        ''' <summary>Completes a part-1 referral for the client; the PK is kept.</summary>
        Public Shared Function emptyReferralPart2(sess As CwApiSession, clientPK As String, referralDoc As Dictionary(Of String, JSONValue)) As Dictionary(Of String, JSONValue)
            ' The part-1 document is sent whole as the Doc parameter, and the reply is the
            ' completed document.
            Return ParamList.GetDoc(sess, "Referral_Empty_Part2", "ClientPK", clientPK, "Doc", referralDoc)
        End Function

        Public Shared Function addReferral(sess As CwApiSession, clientPK As String, referralDoc As Dictionary(Of String, JSONValue)) As Dictionary(Of String, JSONValue)
            Return ParamList.SaveDoc(sess, "Referral_Add", "ClientPK", clientPK, "Doc", referralDoc)
        End Function

        ''' <summary>Adds a referral from its values, sent from the session's provider.</summary>
        Public Shared Function addReferral(sess As CwApiSession, clientPK As String, referralDate As Date, statusRFK As String, typeRFK As String,
                                           toDomainPK As String, externalProviderFK As String, subserviceFK As String, serviceCategoryRFK As String,
                                           dateReceived As Object, comment As String, serviceFK As String, isSilent As Boolean, classFK As String) As Dictionary(Of String, JSONValue)
            ' A referral takes three round trips. Part1 returns an empty record with its PK, and
            ' the four row-0 fields below are set on it. Part2 completes it for the client, then
            ' the remaining values are set and the result is added.
            Dim d As Dictionary(Of String, JSONValue) = emptyReferralPart1(sess)
            Doc.SetRowValForColumn(d, New JSONValue(referralDate), "rfr_date", 0)
            Doc.SetRowValForColumn(d, New JSONValue(typeRFK), "rfr_rfr_tp_rfk", 0)
            ' The referring provider and, below, rfr_from_dmn_fk both take sess.DomainPK, so the
            ' session must be logged in for them to be filled.
            Doc.SetRowValForColumn(d, New JSONValue(sess.DomainPK), "rfr_rfr_prv_rfk", 0)
            Doc.SetRowValForColumn(d, New JSONValue(serviceCategoryRFK), "rfr_srv_ct_rfk", 0)
            ' d is replaced by Part2's reply, so the values set below land on the completed
            ' document, not on the Part1 one.
            d = emptyReferralPart2(sess, clientPK, d)
            Dim values As New Dictionary(Of String, Object) From {
                {"rfr_date_referred", referralDate}, {"rfr_from_dmn_fk", sess.DomainPK}, {"rfr_rfr_st_rfk", statusRFK},
                {"rfr_to_dmn_fk", toDomainPK}, {"rfr_ext_pr_fk", externalProviderFK}, {"rfr_sbs_fk", subserviceFK},
                {"rfr_date_received", dateReceived}, {"rfr_comment", comment}, {"rfr_srv_fk", serviceFK},
                {"rfr_is_silent", isSilent}, {"rfr_rfr_cl_fk", classFK}}
            ' Each value goes through ToJSON: a Nothing dateReceived is sent as null, a Date as a
            ' date, and isSilent as a Boolean. Each key is a distinct column, so the loop's order
            ' does not matter.
            For Each kv As KeyValuePair(Of String, Object) In values
                Doc.SetRowValForColumn(d, ParamList.ToJSON(kv.Value), kv.Key, 0)
            Next
            ' d is a dictionary, so this resolves to the three-argument overload above, which
            ' saves through Referral_Add.
            Return addReferral(sess, clientPK, d)
        End Function

        Public Shared Function getReferral(sess As CwApiSession, referralPK As String) As Dictionary(Of String, JSONValue)
            ' Get and delete name the referral only by PK, while an update sends the whole
            ' document back.
            Return ParamList.GetDoc(sess, "Referral_Get", "PK", referralPK)
        End Function

        Public Shared Function updateReferral(sess As CwApiSession, referralDoc As Dictionary(Of String, JSONValue)) As Dictionary(Of String, JSONValue)
            Return ParamList.SaveDoc(sess, "Referral_Update", "Doc", referralDoc)
        End Function

        Public Shared Function deleteReferral(sess As CwApiSession, referralPK As String) As Dictionary(Of String, JSONValue)
            Return ParamList.SaveDoc(sess, "Referral_Delete", "PK", referralPK)
        End Function
    End Class

    Public Class CustomFields
        Public Shared Function GetClientAnnualCustomHistory(sess As CwApiSession, clientPK As String) As Dictionary(Of String, JSONValue)
            Return ParamList.GetDoc(sess, "Client_Annual_Custom_History", "ClientPK", clientPK)
        End Function

        ''' <summary>
        ''' tab is an Integer and goes as a Double.
        ''' </summary>
        Public Shared Function getCustomClientTab(sess As CwApiSession, mapClientPK As String, tab As Integer) As Dictionary(Of String, JSONValue)
            Return ParamList.GetDoc(sess, "CST_Client_Tab", "MapClientPK", mapClientPK, "Tab", tab)
        End Function

        Public Shared Function getAttachmentList(sess As CwApiSession, attachmentFK As String) As Dictionary(Of String, JSONValue)
            Return ParamList.GetDoc(sess, "ATT_Attachment_List", "AttachmentFK", attachmentFK)
        End Function

        Public Shared Function getAttachmentFileStream(sess As CwApiSession, attachmentPK As String) As CwFileStream
            Dim d As Dictionary(Of String, JSONValue) = ParamList.GetDoc(sess, "ATT_Attachment_File", "PK", attachmentPK)
            ' The FileData column holds the file as base64. It is decoded whole into memory, so
            ' the stream is as large as the file.
            Return New CwFileStream(Convert.FromBase64String(Doc.RowValFromColName(d, "FileData").Rval.GetKnownString()))
        End Function

        ''' <summary>A new record of the subform type, with its PK, to fill in and add.</summary>
        Public Shared Function getEmptyCustomSubform(sess As CwApiSession, subformTypePK As String) As Dictionary(Of String, JSONValue)
            ' Use with addCustomSubformRecord: fetch the empty record, fill its row, then add it
            ' for the client.
            Return ParamList.GetDoc(sess, "CST_Subform_Empty", "SubformTypePK", subformTypePK)
        End Function

        Public Shared Function addCustomSubformRecord(sess As CwApiSession, clientPK As String, subformDoc As Dictionary(Of String, JSONValue)) As Dictionary(Of String, JSONValue)
            Return ParamList.SaveDoc(sess, "CST_Subform_Add", "ClientPK", clientPK, "Doc", subformDoc)
        End Function

        Public Shared Function getCustomSubformRecord(sess As CwApiSession, recordPK As String, subformTypePK As String) As Dictionary(Of String, JSONValue)
            ' A record is named by its PK together with its subform type, in get and delete alike.
            Return ParamList.GetDoc(sess, "CST_Subform_Get", "PK", recordPK, "SubformTypePK", subformTypePK)
        End Function

        Public Shared Function updateCustomSubformRecord(sess As CwApiSession, subformDoc As Dictionary(Of String, JSONValue)) As Dictionary(Of String, JSONValue)
            Return ParamList.SaveDoc(sess, "CST_Subform_Update", "Doc", subformDoc)
        End Function

        Public Shared Function deleteCustomSubformRecord(sess As CwApiSession, recordPK As String, subformTypePK As String) As Dictionary(Of String, JSONValue)
            Return ParamList.SaveDoc(sess, "CST_Subform_Delete", "PK", recordPK, "SubformTypePK", subformTypePK)
        End Function

        Public Shared Function getComboBoxValues(sess As CwApiSession, recordPK As String, locationRFK As String) As Dictionary(Of String, JSONValue)
            Return ParamList.GetDoc(sess, "CST_Combo_Box_Values", "RecordPK", recordPK, "LocationRFK", locationRFK)
        End Function

        Public Shared Function emptyComboBoxValue(sess As CwApiSession, recordPK As String) As Dictionary(Of String, JSONValue)
            Return ParamList.GetDoc(sess, "CST_Combo_Box_Value_Empty", "RecordPK", recordPK)
        End Function

        Public Shared Function addComboBoxValue(sess As CwApiSession, recordPK As String, label As String, code As String) As Dictionary(Of String, JSONValue)
            Return ParamList.SaveDoc(sess, "CST_Combo_Box_Value_Add", "RecordPK", recordPK, "Label", label, "Code", code)
        End Function
    End Class

    Public Class CustReport
        Public Shared Function customReportExists(sess As CwApiSession, reportName As String) As Boolean
            ' True when the list for that name has at least one row.
            Return Doc.NumDocRows(ParamList.GetDoc(sess, "Custom_Report_List", "Name", reportName)) > 0
        End Function

        Public Shared Function addReport(sess As CwApiSession, reportPK As String, reportName As String, reportType As String, description As String) As Dictionary(Of String, JSONValue)
            Return ParamList.SaveDoc(sess, "Custom_Report_Add", "PK", reportPK, "Name", reportName, "Type", reportType, "Description", description)
        End Function

        Public Shared Function addReportSelectField(sess As CwApiSession, reportPK As String, field As String) As Dictionary(Of String, JSONValue)
            Return ParamList.SaveDoc(sess, "Custom_Report_Add_Select_Field", "PK", reportPK, "Field", field)
        End Function

        ''' <summary>Keeps only clients whose field has a value.</summary>
        Public Shared Function addNotNullReportCriterion(sess As CwApiSession, reportPK As String, field As String, value As Object) As Dictionary(Of String, JSONValue)
            ' Uses the same Custom_Report_Add_Criterion call as addReportCriterion below. NotNull
            ' True with a Value selects this form, while addReportCriterion sends NotNull False
            ' with a subfilter Doc.
            Return ParamList.SaveDoc(sess, "Custom_Report_Add_Criterion", "PK", reportPK, "Field", field, "NotNull", True, "Value", value)
        End Function

        ''' <summary>An empty criterion (subfilter) document for the field, to fill in row 0.</summary>
        Public Shared Function EmptySubfilter(sess As CwApiSession, field As String, isPicklist As Boolean) As Dictionary(Of String, JSONValue)
            Return ParamList.GetDoc(sess, "Custom_Report_Empty_Subfilter", "Field", field, "IsPicklist", isPicklist)
        End Function

        ''' <summary>Keeps only clients whose field equals the subfilter's crt_equals value.</summary>
        Public Shared Function addReportCriterion(sess As CwApiSession, reportPK As String, field As String, subfilter As Dictionary(Of String, JSONValue),
                                                  criterionType As String, groupLabel As String, description As String, negate As Boolean, orWithPrevious As Boolean) As Dictionary(Of String, JSONValue)
            ' The subfilter can be an EmptySubfilter document with row 0 filled in. negate and
            ' orWithPrevious go as Booleans.
            Return ParamList.SaveDoc(sess, "Custom_Report_Add_Criterion", "PK", reportPK, "Field", field, "NotNull", False, "Doc", subfilter,
                                     "Type", criterionType, "GroupLabel", groupLabel, "Description", description, "Negate", negate, "OrWithPrevious", orWithPrevious)
        End Function

        ''' <summary>The report's CSV (a header row, then one row per client) over the period from..to when given.</summary>
        Public Shared Function GetReportCsvStream(sess As CwApiSession, reportPK As String, fromDate As Object, toDate As Object, filterText As String,
                                                  includeDeleted As Boolean, includeTotals As Boolean) As CwFileStream
            ' fromDate and toDate are Objects so they can be Nothing, which ToJSON sends as null;
            ' a Date is sent as a date.
            Dim d As Dictionary(Of String, JSONValue) = ParamList.GetDoc(sess, "Custom_Report_CSV", "PK", reportPK, "From", fromDate, "To", toDate,
                                                                         "Filter", filterText, "IncludeDeleted", includeDeleted, "IncludeTotals", includeTotals)
            ' The CSV text is encoded as UTF-8 into an in-memory stream.
            Return New CwFileStream(Encoding.UTF8.GetBytes(Doc.RowValFromColName(d, "CSV").Rval.GetKnownString()))
        End Function
    End Class

    Public Class User
        Public Shared Function ResetPassword(sess As CwApiSession, userPK As String, userName As String, newPassword As String) As Dictionary(Of String, JSONValue)
            ' A password change goes through SaveDoc with both the user's PK and name.
            Return ParamList.SaveDoc(sess, "User_Reset_Password", "UserPK", userPK, "User", userName, "Password", newPassword)
        End Function
    End Class

    ''' <summary>A downloaded file held in memory.</summary>
    Public Class CwFileStream
        Inherits MemoryStream

        Public Sub New(data As Byte())
            ' MemoryStream wraps the given array without copying it, starting at position 0 and
            ' unable to grow past it.
            MyBase.New(data)
        End Sub

        Public Sub saveToFile(path As String)
            ' ToArray copies the whole contents whatever the stream's position, and WriteAllBytes
            ' replaces any existing file at path.
            File.WriteAllBytes(path, ToArray())
        End Sub
    End Class
End Namespace
