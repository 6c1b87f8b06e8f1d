' Start has to follow the constructor, which loads the seed tables and settings: it opens the
' listener and runs Serve on a background thread until Stop closes the listener. Serve reads each
' request's request/params and, while holding the lock on mTables, has Handle dispatch on
' requestedDocumentID. Domain_List, Login, API_Worker_Login and OAuth_Login are answered without a
' session; every other document needs a SessionToken that NewSession has stored. Handle's result
' goes back as the reply's doc. Any exception instead gives an error field with its message. Rows
' creates an empty table for a name the seed lacks, so reads of such a table find no rows rather
' than failing.
Imports System.Globalization
Imports System.Net
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Threading

' STAND-IN: replaces the records server (its HTTP JSON API), a product that can't be had here.
' It serves {prefix}/api and {prefix}/oauth_api on loopback with the request format that
' 003's CwApi sends, over data held in memory and loaded from seed.json at start. Every request
' is a real operation on that data. The sign-in service behind the certificate login is not
' rebuilt: OAuth_Login checks the token's signature against the certificate given with --cert,
' its audience and its expiry.
'
' Start: mono CwServer.exe [port=8081] [prefix=careware] [--cert file.cer] [--seed seed.json]

Public Class Server
    Private ReadOnly mListener As New HttpListener
    Private ReadOnly mTables As New Dictionary(Of String, List(Of Dictionary(Of String, JSONValue)))(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly mSettings As Dictionary(Of String, JSONValue)
    Private ReadOnly mSessions As New Dictionary(Of String, Dictionary(Of String, JSONValue))
    Private ReadOnly mCertificate As X509Certificate2
    Private mThread As Thread

    Public Shared Sub Main(args As String())
        Dim positional As New List(Of String), cert As String = Nothing
        Dim seed As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "seed.json")
        For i As Integer = 0 To args.Length - 1
            If args(i) = "--cert" Then
                i += 1 : cert = args(i)
            ElseIf args(i) = "--seed" Then
                i += 1 : seed = args(i)
            Else
                positional.Add(args(i))
            End If
        Next
        Dim port As Integer = If(positional.Count > 0, CInt(positional(0)), 8081)
        Dim prefix As String = If(positional.Count > 1, positional(1), "careware")
        Dim s As New Server(port, prefix, seed, cert)
        s.Start()
        Console.WriteLine("Records server stand-in on http://localhost:" & port & "/" & prefix & "/api")
        Thread.Sleep(Timeout.Infinite)
    End Sub

    Public Sub New(port As Integer, prefix As String, seedPath As String, Optional certificatePath As String = Nothing)
        Dim seed As Dictionary(Of String, JSONValue) = (New JSONStreamer).ReadJSONData(File.ReadAllText(seedPath))
        mSettings = seed("settings").GetKnownObjectAsDictionary()
        For Each kv As KeyValuePair(Of String, JSONValue) In seed("tables").GetKnownObjectAsDictionary()
            mTables(kv.Key) = kv.Value.GetKnownArrayAsList().ConvertAll(Function(r) r.GetKnownObjectAsDictionary())
        Next
        If certificatePath IsNot Nothing Then mCertificate = New X509Certificate2(certificatePath)
        mListener.Prefixes.Add("http://localhost:" & port & "/" & prefix & "/")
    End Sub

    Public Sub Start()
        mListener.Start()
        mThread = New Thread(AddressOf Serve) With {.IsBackground = True}
        mThread.Start()
    End Sub

    Public Sub [Stop]()
        mListener.Close()
    End Sub

    ''' <summary>The rows of a table, for a caller that checks what the server holds.</summary>
    Public Function Table(name As String) As List(Of Dictionary(Of String, JSONValue))
        SyncLock mTables
            Return New List(Of Dictionary(Of String, JSONValue))(Rows(name))
        End SyncLock
    End Function

    Private Sub Serve()
        While mListener.IsListening
            Dim ctx As HttpListenerContext
            Try
                ctx = mListener.GetContext()
            Catch ex As Exception
                Return
            End Try
            Dim reply As New Dictionary(Of String, JSONValue) From {{"T>", New JSONValue("ApiReply")}}
            Try
                Dim body As String = New StreamReader(ctx.Request.InputStream, Encoding.UTF8).ReadToEnd()
                Dim p As Dictionary(Of String, JSONValue) = JSON.GetValueOf("request/params", (New JSONStreamer).ReadJSONData(body)).Rval.GetKnownObjectAsDictionary()
                SyncLock mTables
                    reply("doc") = New JSONValue(Handle(p, ctx.Request.Url.AbsolutePath.EndsWith("/oauth_api")))
                End SyncLock
                If Cw6HttpClient.CwApi.Doc.RowValFromColName(reply("doc").GetKnownObjectAsDictionary(), "SessionToken").Found Then ctx.Response.AppendHeader("Set-Cookie", "XSRF-TOKEN=" & Convert.ToBase64String(Guid.NewGuid().ToByteArray()) & "; Path=/")
            Catch ex As Exception
                reply.Remove("doc")
                reply("error") = New JSONValue(ex.Message)
            End Try
            Dim bytes As Byte() = Encoding.UTF8.GetBytes(JSON.EncodeToStr(reply))
            ctx.Response.ContentType = "application/json"
            ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
            ctx.Response.Close()
        End While
    End Sub

    ' ---------------------------------------------------------------- requests

    Private Function Handle(p As Dictionary(Of String, JSONValue), isOauth As Boolean) As Dictionary(Of String, JSONValue)
        Dim docId As String = S(p, "requestedDocumentID")
        Select Case docId
            Case "Domain_List"
                Return MakeDoc(Rows("Domains"))
            Case "Login"
                Dim user As Dictionary(Of String, JSONValue) = CheckUser(p)
                If S(user, "TwoFactorCode") <> S(p, "TwoFactorCode") Then Throw New Exception("Invalid two-factor code")
                Return NewSession(user, S(p, "DomainPK"))
            Case "API_Worker_Login"
                Dim user As Dictionary(Of String, JSONValue) = CheckUser(p)
                If S(p, "Database") <> S(mSettings, "database") Then Throw New Exception("Unknown database " & S(p, "Database"))
                Return NewSession(user, S(user, "DomainPK"))
            Case "OAuth_Login"
                If Not isOauth Then Throw New Exception("OAuth_Login is served on oauth_api")
                CheckToken(S(p, "AuthToken"))
                Return NewSession(Need("Users", "User", S(p, "User")), S(p, "DomainPK"))
        End Select

        Dim sess As Dictionary(Of String, JSONValue) = Nothing
        If Not mSessions.TryGetValue(S(p, "SessionToken"), sess) Then Throw New Exception("Invalid session token")
        Dim clientPK As String = S(p, "ClientPK")

        Select Case docId
            Case "Logout"
                mSessions.Remove(S(p, "SessionToken"))
                Return MakeDoc(New List(Of Dictionary(Of String, JSONValue)))
            Case "Client_Search"
                Dim found As List(Of Dictionary(Of String, JSONValue)) = Rows("Clients").FindAll(
                    Function(c) {"firstName", "lastName", "middleName", "dob", "clientID", "gender"}.All(
                        Function(f) S(p, f) = "" OrElse S(p, f) = "*" OrElse String.Equals(S(c, f), S(p, f), StringComparison.OrdinalIgnoreCase)))
                Return MakeDoc(found)
            Case "Client_Personal_Info"
                Return MakeDoc(Need("Clients", "ClientPK", clientPK))
            Case "Client_Add"
                If Find("Clients", "ClientPK", clientPK) IsNot Nothing Then Throw New Exception("A client with PK " & clientPK & " exists")
                Dim labels As Dictionary(Of String, JSONValue) = mSettings("genderLabels").GetKnownObjectAsDictionary()
                If Not labels.ContainsKey(S(p, "genderKey")) Then Throw New Exception("Unknown gender code " & S(p, "genderKey"))
                Dim c As New Dictionary(Of String, JSONValue)
                For Each f As String In {"ClientPK", "firstName", "middleName", "lastName", "genderKey"}
                    c(f) = New JSONValue(S(p, f))
                Next
                c("MapClientPK") = New JSONValue(Guid.NewGuid().ToString())
                ' One more than the highest number in use, so a delete never frees an ID for reuse.
                Dim highest As Integer = Rows("Clients").Select(Function(x) CInt("0" & New String(S(x, "clientID").Where(AddressOf Char.IsDigit).ToArray()))).DefaultIfEmpty(0).Max()
                c("clientID") = New JSONValue("CW" & (highest + 1).ToString("00000"))
                c("gender") = labels(S(p, "genderKey"))
                c("dob") = New JSONValue(Date.Parse(S(p, "dob"), CultureInfo.InvariantCulture))
                Rows("Clients").Add(c)
                Return MakeDoc(c)
            Case "Client_Delete"
                Return DeleteRow("Clients", "ClientPK", clientPK)
            Case "Client_Lab_History", "Client_Services", "Client_Screening_Lab_History", "Client_Screening_History", "Client_Medication_History",
                 "Client_Referral_List", "Client_Annual_Screening_History", "Client_Insurance_Assessment_History", "Client_Poverty_Level_History",
                 "Client_Annual_Custom_History", "Client_Annual_Review_Quarter_History"
                Need("Clients", "ClientPK", clientPK)
                ' Every parameter besides the request's own narrows the rows.
                Dim filters As IEnumerable(Of String) = p.Keys.Where(Function(k) k <> "requestedDocumentID" AndAlso k <> "SessionToken")
                Return MakeDoc(Rows(docId).FindAll(Function(r) filters.All(Function(f) String.Equals(S(r, f), S(p, f), StringComparison.OrdinalIgnoreCase))), docId)
            Case "Lab_Add"
                Need("Clients", "ClientPK", clientPK)
                Dim assay As Dictionary(Of String, JSONValue) = Need("Assays", "PK", S(p, "AssayPK"))
                Dim lab As New Dictionary(Of String, JSONValue) From {
                    {"tst_pk", New JSONValue(Guid.NewGuid().ToString())}, {"ClientPK", p("ClientPK")}, {"tst_date", p("tst_date")},
                    {"tst_df_test_name", assay("ass_label")}, {"ass_label", assay("ass_label")}, {"tst_operator", p("tst_operator")},
                    {"tst_quantitative_result", p("tst_quantitative_result")}, {"tst_comment", p("tst_comment")},
                    {"tst_text_result", p("tst_text_result")}, {"dmn_name", sess("DomainName")}}
                Rows("Client_Lab_History").Add(lab)
                Return MakeDoc(lab)
            Case "Lab_Delete"
                Return DeleteRow("Client_Lab_History", "tst_pk", S(p, "PK"))
            Case "Referral_Empty_Part1"
                Return MakeDoc(New Dictionary(Of String, JSONValue) From {{"PK", New JSONValue(Guid.NewGuid().ToString())}})
            Case "Referral_Empty_Part2"
                Need("Clients", "ClientPK", clientPK)
                Dim r As Dictionary(Of String, JSONValue) = DocRow(p)
                r("rfr_cln_fk") = New JSONValue(clientPK)
                Return MakeDoc(r)
            Case "Referral_Add"
                Need("Clients", "ClientPK", clientPK)
                Dim r As Dictionary(Of String, JSONValue) = DocRow(p)
                r("ClientPK") = New JSONValue(clientPK)
                r("direction") = New JSONValue(If(String.Equals(S(r, "rfr_from_dmn_fk"), S(sess, "DomainPK"), StringComparison.OrdinalIgnoreCase), "Sent", "Received"))
                r("from_domain") = New JSONValue(DomainName(S(r, "rfr_from_dmn_fk")))
                r("to_domain") = New JSONValue(DomainName(S(r, "rfr_to_dmn_fk")))
                Return AddRow("Client_Referral_List", "PK", r)
            Case "Referral_Get"
                Return MakeDoc(Need("Client_Referral_List", "PK", S(p, "PK")))
            Case "Referral_Update"
                Return UpdateRow("Client_Referral_List", "PK", DocRow(p))
            Case "Referral_Delete"
                Return DeleteRow("Client_Referral_List", "PK", S(p, "PK"))
            Case "CST_Client_Tab"
                Dim c As Dictionary(Of String, JSONValue) = Need("Clients", "MapClientPK", S(p, "MapClientPK"))
                Dim columnsKey As String = "CST_Client_Tab_" & S(p, "Tab")
                Return MakeDoc(FilledRow(columnsKey, c), columnsKey)
            Case "ATT_Attachment_List"
                Return MakeDoc(Rows("Attachments").FindAll(Function(a) S(a, "att_fk") = S(p, "AttachmentFK")))
            Case "ATT_Attachment_File"
                Return MakeDoc(Need("Attachments", "att_pk", S(p, "PK")))
            Case "CST_Subform_Empty"
                Dim columnsKey As String = "CST_Subform_" & S(p, "SubformTypePK").ToUpper()
                Dim r As Dictionary(Of String, JSONValue) = FilledRow(columnsKey, New Dictionary(Of String, JSONValue))
                r("PK") = New JSONValue(Guid.NewGuid().ToString())
                r("SubformTypePK") = p("SubformTypePK")
                Return MakeDoc(r, columnsKey)
            Case "CST_Subform_Add"
                Need("Clients", "ClientPK", clientPK)
                Dim r As Dictionary(Of String, JSONValue) = DocRow(p)
                r("ClientPK") = New JSONValue(clientPK)
                Return AddRow("CST_Subform", "PK", r)
            Case "CST_Subform_Get"
                Dim r As Dictionary(Of String, JSONValue) = Need("CST_Subform", "PK", S(p, "PK"))
                If Not String.Equals(S(r, "SubformTypePK"), S(p, "SubformTypePK"), StringComparison.OrdinalIgnoreCase) Then Throw New Exception("Record " & S(p, "PK") & " is not of subform type " & S(p, "SubformTypePK"))
                Return MakeDoc(r)
            Case "CST_Subform_Update"
                Return UpdateRow("CST_Subform", "PK", DocRow(p))
            Case "CST_Subform_Delete"
                Return DeleteRow("CST_Subform", "PK", S(p, "PK"))
            Case "CST_Combo_Box_Values"
                Return MakeDoc(Rows("ComboBoxValues").FindAll(Function(v) String.Equals(S(v, "RecordPK"), S(p, "RecordPK"), StringComparison.OrdinalIgnoreCase) AndAlso S(v, "LocationRFK") = S(p, "LocationRFK")))
            Case "CST_Combo_Box_Value_Empty"
                Need("ComboBoxValues", "RecordPK", S(p, "RecordPK"))
                Return MakeDoc(New Dictionary(Of String, JSONValue) From {{"RecordPK", p("RecordPK")}, {"Code", New JSONValue("")}, {"Label", New JSONValue("")}})
            Case "CST_Combo_Box_Value_Add"
                Dim record As Dictionary(Of String, JSONValue) = Need("ComboBoxValues", "RecordPK", S(p, "RecordPK"))
                Dim v As New Dictionary(Of String, JSONValue) From {
                    {"RecordPK", record("RecordPK")}, {"LocationRFK", record("LocationRFK")}, {"Code", p("Code")}, {"Label", p("Label")},
                    {"PK", New JSONValue(Rows("ComboBoxValues").Max(Function(x) x("PK").GetKnownDouble()) + 1)}}
                Rows("ComboBoxValues").Add(v)
                Return MakeDoc(v)
            Case "Custom_Report_List"
                Return MakeDoc(Rows("Reports").FindAll(Function(r) S(r, "Name") = S(p, "Name")))
            Case "Custom_Report_Add"
                Return AddRow("Reports", "PK", New Dictionary(Of String, JSONValue) From {
                    {"PK", p("PK")}, {"Name", p("Name")}, {"Type", p("Type")}, {"Description", p("Description")},
                    {"Fields", New JSONValue(New List(Of JSONValue))}, {"Criteria", New JSONValue(New List(Of JSONValue))}})
            Case "Custom_Report_Add_Select_Field"
                Need("Reports", "PK", S(p, "PK"))("Fields").GetKnownArrayAsList().Add(p("Field"))
                Return MakeDoc(New List(Of Dictionary(Of String, JSONValue)))
            Case "Custom_Report_Add_Criterion"
                Dim report As Dictionary(Of String, JSONValue) = Need("Reports", "PK", S(p, "PK"))
                Dim criterion As New Dictionary(Of String, JSONValue) From {{"Field", p("Field")}}
                If Not p("NotNull").GetKnownBoolean() Then
                    Dim sub0 As Dictionary(Of String, JSONValue) = DocRow(p)
                    Dim equalsKey As String = sub0.Keys.FirstOrDefault(Function(k) k.StartsWith("crt_equals") AndAlso Not k.StartsWith("crt_equals_label") AndAlso S(sub0, k) <> "")
                    If equalsKey Is Nothing Then Throw New Exception("The subfilter has no crt_equals value")
                    criterion("Equals") = sub0(equalsKey)
                End If
                report("Criteria").GetKnownArrayAsList().Add(New JSONValue(criterion))
                Return MakeDoc(New List(Of Dictionary(Of String, JSONValue)))
            Case "Custom_Report_Empty_Subfilter"
                Return MakeDoc(New Dictionary(Of String, JSONValue) From {{"crt_field", p("Field")}})
            Case "Custom_Report_CSV"
                Return MakeDoc(New Dictionary(Of String, JSONValue) From {{"CSV", New JSONValue(ReportCsv(Need("Reports", "PK", S(p, "PK")), S(p, "From"), S(p, "To")))}})
            Case "User_Reset_Password"
                Dim user As Dictionary(Of String, JSONValue) = Need("Users", "UserPK", S(p, "UserPK"))
                If Not String.Equals(S(user, "User"), S(p, "User"), StringComparison.OrdinalIgnoreCase) Then Throw New Exception("User " & S(p, "User") & " does not have PK " & S(p, "UserPK"))
                user("Password") = p("Password")
                Return MakeDoc(New List(Of Dictionary(Of String, JSONValue)))
        End Select
        Throw New Exception("Unknown document " & docId)
    End Function

    ' ---------------------------------------------------------------- sign-in

    Private Function CheckUser(p As Dictionary(Of String, JSONValue)) As Dictionary(Of String, JSONValue)
        Dim user As Dictionary(Of String, JSONValue) = Find("Users", "User", S(p, "User"))
        If user Is Nothing OrElse S(user, "Password") <> S(p, "Password") Then Throw New Exception("Invalid user name or password")
        Return user
    End Function

    Private Function NewSession(user As Dictionary(Of String, JSONValue), domainPK As String) As Dictionary(Of String, JSONValue)
        Dim domain As Dictionary(Of String, JSONValue) = Need("Domains", "DomainPK", domainPK)
        Dim sess As New Dictionary(Of String, JSONValue) From {
            {"SessionToken", New JSONValue(Guid.NewGuid().ToString("N"))}, {"DomainPK", domain("DomainPK")},
            {"DomainName", domain("DomainName")}, {"User", user("User")}, {"Version", mSettings("version")}}
        mSessions(S(sess, "SessionToken")) = sess
        Return MakeDoc(sess)
    End Function

    ''' <summary>An RS256 token signed by the certificate's key, for the configured audience, not expired.</summary>
    Private Sub CheckToken(token As String)
        If mCertificate Is Nothing Then Throw New Exception("No certificate is configured for OAuth sign-in")
        Dim parts As String() = token.Split("."c)
        If parts.Length <> 3 Then Throw New Exception("Malformed token")
        Dim signature As Byte() = FromBase64Url(parts(2))
        If Not mCertificate.GetRSAPublicKey().VerifyData(Encoding.ASCII.GetBytes(parts(0) & "." & parts(1)), signature, HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1) Then
            Throw New Exception("Token signature is not valid")
        End If
        Dim claims As Dictionary(Of String, JSONValue) = (New JSONStreamer).ReadJSONData(Encoding.UTF8.GetString(FromBase64Url(parts(1))))
        If S(claims, "aud") <> S(mSettings, "oauthResourceId") Then Throw New Exception("Token audience is not valid")
        If claims("exp").GetKnownDouble() < DateTimeOffset.UtcNow.ToUnixTimeSeconds() Then Throw New Exception("Token has expired")
    End Sub

    Private Shared Function FromBase64Url(s As String) As Byte()
        s = s.Replace("-"c, "+"c).Replace("_"c, "/"c)
        Return Convert.FromBase64String(s.PadRight(s.Length + (4 - s.Length Mod 4) Mod 4, "="c))
    End Function

    ' ---------------------------------------------------------------- reports

    ''' <summary>
    ''' The report's select fields over the clients that pass its criteria (and, when the report
    ''' names a DateField and a period is given, whose date lies in it), as CSV with a header row.
    ''' </summary>
    Private Function ReportCsv(report As Dictionary(Of String, JSONValue), fromDate As String, toDate As String) As String
        Dim fields As List(Of String) = report("Fields").GetKnownArrayAsList().ConvertAll(Function(f) f.GetKnownString())
        Dim sb As New StringBuilder(String.Join(",", fields.ConvertAll(AddressOf CsvField)) & vbCrLf)
        For Each c As Dictionary(Of String, JSONValue) In Rows("Clients")
            Dim keep As Boolean = report("Criteria").GetKnownArrayAsList().All(
                Function(crit)
                    Dim cr As Dictionary(Of String, JSONValue) = crit.GetKnownObjectAsDictionary()
                    Dim v As String = ClientField(c, S(cr, "Field"))
                    Return If(cr.ContainsKey("Equals"), v = S(cr, "Equals"), v <> "")
                End Function)
            If keep AndAlso S(report, "DateField") <> "" AndAlso fromDate <> "" Then
                Dim d As String = ClientField(c, S(report, "DateField"))
                keep = d <> "" AndAlso Date.Parse(d, CultureInfo.InvariantCulture) >= Date.Parse(fromDate, CultureInfo.InvariantCulture) AndAlso
                       (toDate = "" OrElse Date.Parse(d, CultureInfo.InvariantCulture) <= Date.Parse(toDate, CultureInfo.InvariantCulture))
            End If
            If keep Then sb.Append(String.Join(",", fields.ConvertAll(Function(f) CsvField(ClientField(c, f)))) & vbCrLf)
        Next
        Return sb.ToString()
    End Function

    ''' <summary>A client's field by name, ignoring case, or through the seed's fieldAliases.</summary>
    Private Function ClientField(c As Dictionary(Of String, JSONValue), field As String) As String
        Dim aliases As Dictionary(Of String, JSONValue) = mSettings("fieldAliases").GetKnownObjectAsDictionary()
        If aliases.ContainsKey(field) Then field = aliases(field).GetKnownString()
        Dim key As String = c.Keys.FirstOrDefault(Function(k) String.Equals(k, field, StringComparison.OrdinalIgnoreCase))
        Return If(key Is Nothing, "", S(c, key))
    End Function

    Private Shared Function CsvField(v As String) As String
        If v.IndexOfAny({","c, """"c, ControlChars.Cr, ControlChars.Lf}) < 0 Then Return v
        Return """" & v.Replace("""", """""") & """"
    End Function

    ' ---------------------------------------------------------------- rows and documents

    Private Function Rows(name As String) As List(Of Dictionary(Of String, JSONValue))
        If Not mTables.ContainsKey(name) Then mTables(name) = New List(Of Dictionary(Of String, JSONValue))
        Return mTables(name)
    End Function

    Private Function Find(table As String, key As String, value As String) As Dictionary(Of String, JSONValue)
        Return Rows(table).Find(Function(r) String.Equals(S(r, key), value, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>The row whose key column holds value; an error reply when there is none.</summary>
    Private Function Need(table As String, key As String, value As String) As Dictionary(Of String, JSONValue)
        Dim r As Dictionary(Of String, JSONValue) = Find(table, key, value)
        If r Is Nothing Then Throw New Exception("Unknown " & key & " " & value)
        Return r
    End Function

    Private Function AddRow(table As String, key As String, row As Dictionary(Of String, JSONValue)) As Dictionary(Of String, JSONValue)
        If Find(table, key, S(row, key)) IsNot Nothing Then Throw New Exception(key & " " & S(row, key) & " exists")
        Rows(table).Add(row)
        Return MakeDoc(row)
    End Function

    Private Function DeleteRow(table As String, key As String, value As String) As Dictionary(Of String, JSONValue)
        Rows(table).Remove(Need(table, key, value))
        Return MakeDoc(New List(Of Dictionary(Of String, JSONValue)))
    End Function

    Private Function UpdateRow(table As String, key As String, row As Dictionary(Of String, JSONValue)) As Dictionary(Of String, JSONValue)
        Dim old As Dictionary(Of String, JSONValue) = Need(table, key, S(row, key))
        For Each kv As KeyValuePair(Of String, JSONValue) In row
            old(kv.Key) = kv.Value
        Next
        Return MakeDoc(old)
    End Function

    ''' <summary>Row 0 of the document sent as the Doc parameter.</summary>
    Private Shared Function DocRow(p As Dictionary(Of String, JSONValue)) As Dictionary(Of String, JSONValue)
        Return New Dictionary(Of String, JSONValue)(p("Doc").GetKnownObjectAsDictionary()("Rows").GetKnownArrayAsList()(0).GetKnownObjectAsDictionary())
    End Function

    ''' <summary>A row with every column of the seed's column list, from values or "".</summary>
    Private Function FilledRow(columnsKey As String, values As Dictionary(Of String, JSONValue)) As Dictionary(Of String, JSONValue)
        Dim columns As JSONValue = Nothing
        If Not mSettings("columns").GetKnownObjectAsDictionary().TryGetValue(columnsKey, columns) Then Throw New Exception("Unknown " & columnsKey)
        Dim r As New Dictionary(Of String, JSONValue)
        For Each col As JSONValue In columns.GetKnownArrayAsList()
            Dim name As String = col.GetKnownObjectAsDictionary()("columnName").GetKnownString()
            r(name) = If(values.ContainsKey(name), values(name), New JSONValue(""))
        Next
        Return r
    End Function

    Private Function DomainName(domainPK As String) As String
        Dim d As Dictionary(Of String, JSONValue) = Find("Domains", "DomainPK", domainPK)
        Return If(d Is Nothing, "", S(d, "DomainName"))
    End Function

    Private Function MakeDoc(row As Dictionary(Of String, JSONValue), Optional columnsKey As String = Nothing) As Dictionary(Of String, JSONValue)
        Return MakeDoc(New List(Of Dictionary(Of String, JSONValue)) From {row}, columnsKey)
    End Function

    ''' <summary>Columns from the seed's list for columnsKey, else one per key found in the rows.</summary>
    Private Function MakeDoc(rows As List(Of Dictionary(Of String, JSONValue)), Optional columnsKey As String = Nothing) As Dictionary(Of String, JSONValue)
        Dim columns As JSONValue = Nothing
        If columnsKey Is Nothing OrElse Not mSettings("columns").GetKnownObjectAsDictionary().TryGetValue(columnsKey, columns) Then
            columns = New JSONValue(rows.SelectMany(Function(r) r.Keys).Distinct().Select(
                Function(k) New JSONValue(New Dictionary(Of String, JSONValue) From {
                    {"columnName", New JSONValue(k)}, {"columnDescription", New JSONValue(k)},
                    {"AdditionalData", New JSONValue(New Dictionary(Of String, JSONValue))}})).ToList())
        End If
        Return New Dictionary(Of String, JSONValue) From {
            {"Columns", columns}, {"Rows", New JSONValue(rows.ConvertAll(Function(r) New JSONValue(r)))}}
    End Function

    ''' <summary>A value as text; "" when missing or null.</summary>
    Private Shared Function S(row As Dictionary(Of String, JSONValue), key As String) As String
        Dim v As JSONValue = Nothing
        If row Is Nothing OrElse Not row.TryGetValue(key, v) Then Return ""
        Return If(v.GetKnownString(), "")
    End Function
End Class
