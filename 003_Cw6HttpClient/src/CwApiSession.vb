Imports ezjson
Imports ezjson.JSON
Imports System.Net.Http
Imports System.Net

''' <summary>
''' CwApiSession contains the state of a session with a CareWare6 server instance:
''' host, port, prefix, session token, domain and user, and the HttpClient with its
''' cookies that CwApiClient uses to post requests and receive responses.
''' </summary>

Public Class CwApiSession
    ' -------------------------------------------------------------
    ' Properties
    ' -------------------------------------------------------------
    ' SessionToken is returned for all api calls that don't return an API
    ' document (XDoc). E.g. set_password, login, get_server_info, why...
    Private mSessionToken As String


    ' -------------------------------------------------------------
    ' Constructor
    ' -------------------------------------------------------------
    Public Sub New(useTls As Boolean,
                   host As String,
                   Optional port As String = "8080",
                   Optional prefix As String = "careware")

        ' Host, port and prefix are read-only after this point, so pointing at another server
        ' needs a new session.
        Me.UseTls = useTls
        Me.Host = host
        Me.Prefix = prefix
        Me.Port = port

        ' ServicePointManager settings are process-wide, so a TLS session forces TLS 1.2 for every
        ' connection in the process.
        If (useTls) Then
            System.Net.ServicePointManager.Expect100Continue = True
            System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12
        End If

        ' This handler keeps its own cookie container, not cookieJar, so cookies received through
        ' this first client are not the ones SetCookies stores.
        Dim handler As WebRequestHandler = New WebRequestHandler()
        handler.UseCookies = True
        handler.UseDefaultCredentials = True

        Cln = New HttpClient(handler)
    End Sub

    ' --------------------------------------
    ' SessionToken is set by api/whoami,
    ' logout, and a successful login
    ' --------------------------------------
    Public Property SessionToken() As String
        Get
            Return mSessionToken
        End Get
        Set(ByVal Value As String)
            mSessionToken = Value
        End Set
    End Property

    ' -------------------------------------------------------------
    ' Parameters / Public Fields
    ' -------------------------------------------------------------
    Public DomainPK As String
    Public DomainName As String
    Public User As String
    Public Version As String
    Public Cln As HttpClient

    ' -------------------------------------------------------------
    ' State / Properties not parsed from JSON data
    ' -------------------------------------------------------------
    Public AuthToken As ezjson.JSONValue ' Used with OAuth2 login credential

    ''' <summary>
    ''' Only the address, token, domain, user and version are written; AuthToken and cookies are
    ''' left out.
    ''' </summary>
    Public Overrides Function ToString() As String
    Dim j As New Dictionary(Of String, JSONValue)
        j("UseTls") = New JSONValue(UseTls)
        j("Host") = New JSONValue(Host)
        j("Port") = New JSONValue(Port)
        j("Prefix") = New JSONValue(Prefix)
        j("SessionToken") = New JSONValue(SessionToken)
        j("DomainPK") = New JSONValue(DomainPK)
        j("DomainName") = New JSONValue(DomainName)
        j("User") = New JSONValue(User)
        j("Version") = New JSONValue(Version)
        Return JSON.EncodeToStr(j)
    End Function

    ' -------------------------------------------------------------
    ' CwApiSession Instance Functions
    ' -------------------------------------------------------------
    Public Function OauthUrl() As String
        Return BaseUrl() + "/oauth_api"
    End Function

    Public Function ApiUrl() As String
        Return BaseUrl() + "/api"
    End Function

    Private Function BaseUrl() As String
        Dim proto As String = "http"
        If (UseTls) Then
            proto = proto + "s"
        End If
        Dim u As String = Host
        If (UseTls AndAlso Port = "8080") Then
            ' don't need to append port
        ElseIf (Port.Length > 0) Then
            u = u & ":" & Port
        End If

        Dim b As String = proto & "://" & u & "/" & Prefix
        Return b
    End Function


    ' -------------------------------------------------------------
    ' Private / receive fields for COM use
    ' -------------------------------------------------------------
    Private mCookies As CookieContainer = New CookieContainer
    Public ReadOnly Property cookieJar() As CookieContainer
        Get
            Return mCookies
        End Get
    End Property
    ''' <summary>
    ''' Starts True so PostJson builds a client on cookieJar once the first cookie has been stored.
    ''' </summary>
    Public cookiesNeedReset As Boolean = True

    Public ReadOnly UseTls As Boolean
    Public ReadOnly Host As String
    Public ReadOnly Port As String
    Public ReadOnly Prefix As String


End Class
