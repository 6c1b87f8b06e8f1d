Imports System.Net
Imports System.Net.Sockets
Imports System.Security.Cryptography.X509Certificates

''' <summary>
''' Starts the records-server stand-in (stubs/CwServer) on a free loopback port with a fresh copy
''' of its seed, and a certificate for the OAuth sign-in.
''' </summary>
Public Class StandIn
    Implements IDisposable

    Public Const Prefix As String = "careware"
    Public ReadOnly Port As Integer
    Public ReadOnly Server As CwServer.Server
    Public Shared ReadOnly Certificate As X509Certificate2 = LoadCertificate("signin")

    Public Sub New()
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Port = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Dim cer As String = Path.Combine(TestDirs.Make("cert"), "signin.cer")
        File.WriteAllBytes(cer, Certificate.Export(X509ContentType.Cert))
        Server = New CwServer.Server(Port, Prefix, Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "seed.json"), cer)
        Server.Start()
    End Sub

    Public Function NewSession() As Cw6HttpClient.CwApiSession
        Return New Cw6HttpClient.CwApiSession(False, "localhost", Port.ToString(), Prefix)
    End Function

    ''' <summary>A session logged in as DEMOUSER the way 005 does it.</summary>
    Public Function WorkerSession() As Cw6HttpClient.CwApiSession
        Dim sess As Cw6HttpClient.CwApiSession = NewSession()
        Cw6HttpClient.CwApi.Session.APIWorkerLogin(sess, "DEMOUSER", "<password>", "default")
        Return sess
    End Function

    ''' <summary>A self-signed certificate with its key from tests/data (signin, other).</summary>
    Public Shared Function LoadCertificate(name As String) As X509Certificate2
        Return New X509Certificate2(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", name & ".pfx"), "test", X509KeyStorageFlags.Exportable)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Server.Stop()
    End Sub
End Class
