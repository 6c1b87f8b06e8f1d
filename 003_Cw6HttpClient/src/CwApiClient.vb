Imports ezjson
Imports ezjson.JSON
Imports System.Net.Http
Imports System.Net


''' <summary>
''' CwApiClient is a singleton object to abstract the CareWare6 HTTP API. As some Cw6HttpClient
''' hosts may not automatically release a reference to a .Net object that is no longer assigned
''' to a variable, Cw6HttpClient is designed to allow (but not require) the caller to explicitly
''' release the reference instead of waiting for the .Net or COM garbage collector to do so.
''' 
''' 1) Get the CwApiClient.Instance object with:
'''   Set cw6 = CwApiClient.Instance()
''' 
''' 2) Create a CwApiSession and pass it to GetDoc, SaveDoc or PostJson.
''' 
''' 3) When you have finished your session release the reference with:
'''    Set sess = Nothing
''' 
''' </summary>

Public Class CwApiClient
    Public Host As String
    Public Prefix As String = "careware"
    Public UseHttps As Boolean = True

    ' -------------------------------------------------------------
    ' Singleton
    ' -------------------------------------------------------------
    Private Shared inst As CwApiClient
    ''' <summary>
    ''' Every caller shares this one instance; the first call creates it.
    ''' </summary>
    Public Shared Function Instance() As CwApiClient
        If (inst Is Nothing) Then
            inst = New CwApiClient()
        End If
        Return inst
    End Function

    Private Sub New()
        ' make sure no other code can instantiate it, it is a singleton
    End Sub

    ' -------------------------------------------------------------
    ' I/O Functions
    ' -------------------------------------------------------------

    ' --- Get one API document ---
    Public Function GetDoc(sess As CwApiSession, paramList As Dictionary(Of String, JSONValue)) As Dictionary(Of String, JSONValue)
        ' The document must be tagged "jParameterList", otherwise nothing is posted and an
        ' exception is thrown.
        Dim r As JSONRval = JSON.GetValueOf("T>", paramList)
        If (Not r.Found OrElse (r.Rval.GetKnownString <> "jParameterList")) Then _
            Throw New Exception("invalid format for jParameterList")
        Debug.Print(JSON.EncodeToStr(paramList))
        ' Used only in the debug output below.
        Dim docID As String = JSON.GetValueOf("params/requestedDocumentID", paramList).Rval.GetKnownString

        Debug.Print("**** GetDoc: " & docID & " ****")

        ' Wrap requested document into jParameterList API document and post
        Dim request As String = CwApi.ParamList.PackageApiRequest(paramList)

        ' Post request, Read document in JSON format
        Dim reply As String = PostJson(sess, request)

        Debug.Print("**** GetDoc reply ****")
        Debug.Print(reply)

        ' Unwrap requested document from ApiReply
        Return CwApi.Doc.UnPackageApiReplyDoc(reply)
    End Function

    Public Function SaveDoc(sess As CwApiSession, paramList As Dictionary(Of String, JSONValue)) As Dictionary(Of String, JSONValue)
        ' Same format check as GetDoc, made before anything is posted.
        Dim r As JSONRval = JSON.GetValueOf("T>", paramList)
        If (Not r.Found OrElse (r.Rval.GetKnownString <> "jParameterList")) Then _
            Throw New Exception("invalid format for jParameterList")
        Debug.Print(JSON.EncodeToStr(paramList))

        Dim docID As String = JSON.GetValueOf("params/requestedDocumentID", paramList).Rval.GetKnownString ' For debug print only

        ' Wrap requested document into jParameterList API document and post
        Dim request As String = CwApi.ParamList.PackageApiRequest(paramList)

        ' Post request, Read document in JSON format
        Debug.Print("**** SaveDoc: " & docID & " ****")
        Dim reply As String = PostJson(sess, request)

        Debug.Print("**** SaveDoc reply ****")
        Debug.Print(reply)

        ' Unpack the ApiReply wrapper doc and return the requested document
        Return CwApi.Doc.UnPackageApiReplyDoc(reply)

    End Function

    ' User this function to obtain controle over HttpClient new or used for calls from this library
    Public Function PostJson(sess As CwApiSession, json As String) As String
        ' The body is sent as UTF-8 with content type application/json.
        Dim content = New StringContent(json, Text.Encoding.UTF8, "application/json")

        ' The client is replaced only when cookies exist and have changed since the last
        ' replacement, so unchanged cookies reuse the current client. The first request always
        ' goes through the client built in the session constructor.
        If (0 < sess.cookieJar.Count AndAlso sess.cookiesNeedReset) Then
            ' Create a new HttpClient that uses the session's cookie container.
            ' Subsequent requests do not require a new instance of HttpClient
            Dim handler As WebRequestHandler = New WebRequestHandler()
            handler.UseCookies = True
            handler.CookieContainer = sess.cookieJar
            handler.UseDefaultCredentials = True
            sess.Cln.Dispose()
            sess.Cln = New HttpClient(handler)
            sess.cookiesNeedReset = False
        End If
        ' Post request, Read document in JSON format
        Dim post As Task(Of HttpResponseMessage) = sess.Cln.PostAsync(sess.ApiUrl(), content)
        ' Cookies are recorded before the body is read so the next call sees them. The status code
        ' is not checked, so the body is returned whatever the status.
        SetCookies(post.Result, sess)
        Dim replyTask As Task(Of String) = post.Result.Content.ReadAsStringAsync
        Return replyTask.Result

    End Function


    ' -------------------------------------------------------------
    ' Private Functions
    ' -------------------------------------------------------------

    '--- Set cookies in session to support CSRF protection ---
    Private Sub SetCookies(message As HttpResponseMessage, ByRef sess As CwApiSession)
        Dim headerVals As IEnumerable(Of String)
        ' TryGetValues leaves headerVals as Nothing when the reply has no Set-Cookie header.
        message.Headers.TryGetValues("Set-Cookie", headerVals)

        If Not IsNothing(headerVals) Then
            For Each cookie In headerVals
                ' Only the leading name=value pair is kept; attributes such as Path or Expires are
                ' dropped and the cookie is stored with path "/". Example: "SID=abc;
                ' Path=/careware; HttpOnly" gives name "SID", value "abc".
                Dim values As String() = cookie.Split(New Char() {";"})
                Dim value As String = values.FirstOrDefault
                ' The name is the text before the first "=" and the value all the text after it,
                ' "=" signs included; a pair with no "=" throws.
                Dim c As Cookie = New Cookie(value.Split(New Char() {"="}, 2)(0), value.Split(New Char() {"="}, 2)(1), "/")
                If sess.cookieJar.Count = 0 Then
                    sess.cookieJar.Add(New Uri(sess.ApiUrl), c)
                    sess.cookiesNeedReset = True
                Else
                    Dim found As Boolean = False
                    ' Cookies are matched by name only, among those sent to ApiUrl.
                    For Each cj As Cookie In sess.cookieJar.GetCookies(New Uri(sess.ApiUrl))
                        If cj.Name = c.Name Then
                            found = True
                            ' Only a changed value sets cookiesNeedReset, so a repeated identical
                            ' cookie does not rebuild the client.
                            If cj.Value <> c.Value Then
                                cj.Value = c.Value
                                sess.cookiesNeedReset = True
                            End If
                            Exit For
                        End If
                    Next
                    If Not found Then
                        sess.cookieJar.Add(New Uri(sess.ApiUrl), c)
                        sess.cookiesNeedReset = True
                    End If
                End If
            Next
        End If
    End Sub

    ' Lookup domain PK or name match from Domain list, returns PK from search (Name or PK) 
    Friend Function searchForDomainKeyOrPhrase(domainListDoc As Dictionary(Of String, JSONValue),
                                                pkOrPhrase As String) As String
        ' Rows are searched in order and the first row that matches wins; an empty list returns ""
        ' without checking the columns.
        For i As Integer = 0 To CwApi.Doc.NumDocRows(domainListDoc) - 1

            ' Check the DomainPK for a key match
            Dim pk As JSONRval = CwApi.Doc.RowValFromColName(domainListDoc, "DomainPK", i)
            If (Not pk.Found) Then _
                    Throw New Exception("This document is is missing the DomainPK column")
            ' An exact key match, ignoring case, is tested before the name on the same row.
            If (pk.Rval.GetKnownString.ToLower = pkOrPhrase.ToLower) Then Return pk.Rval.GetKnownString.ToLower


            ' Check DomainName for a phrase match
            Dim n As JSONRval = CwApi.Doc.RowValFromColName(domainListDoc, "DomainName", i)
            If (Not n.Found) Then _
                    Throw New Exception("This document is is missing the DomainName column")
            ' A name match is a case-insensitive substring test, so "north" matches "Northside";
            ' an empty phrase matches the first row. The lower-cased key is returned.
            If (n.Rval.GetKnownString.ToLower.Contains(pkOrPhrase.ToLower)) Then Return pk.Rval.GetKnownString.ToLower


            ' No match on this row, continue the search
        Next
        Return ""
    End Function

End Class
