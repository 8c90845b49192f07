Imports System.Data.SqlClient
Imports System.Diagnostics
Imports System.IO
Imports System.Net
Imports System.Net.Sockets

' Starts the program through start.sh on ports of its own with a fresh database that holds no sample data
' (the online host stand-in keeps its sample accounts).
Public Class StandIn
    Implements IDisposable

    Public ReadOnly Root As String
    Public ReadOnly RunFolder As String
    Public ReadOnly SqlPort As Integer = FreePort()
    Public ReadOnly HostPort As Integer = FreePort()
    Public ReadOnly WebPort As Integer = FreePort()
    Public ReadOnly FastCgiPort As Integer = FreePort()

    Public Sub New()
        Root = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", ".."))
        RunFolder = Path.Combine(Path.GetTempPath(), "bqtest-" & Guid.NewGuid().ToString("N"))
        RunStart("")
        ' The test fixture page that opens a session behind the licence check (LoginFixture)
        Dim fixture = Path.Combine(Root, "tests", "LoginFixture")
        File.Copy(Path.Combine(fixture, "bin", "Debug", "net48", "LoginFixture.dll"), Path.Combine(RunFolder, "site", "bin", "LoginFixture.dll"))
        File.Copy(Path.Combine(fixture, "TestLogin.aspx"), Path.Combine(RunFolder, "site", "Mobile", "TestLogin.aspx"))
    End Sub

    Private Shared Function FreePort() As Integer
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        FreePort = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
    End Function

    Private Sub RunStart(ByVal args As String)
        Dim psi As New ProcessStartInfo("bash", Path.Combine(Root, "start.sh") & " " & args)
        psi.UseShellExecute = False
        psi.EnvironmentVariables("BQ_RUN") = RunFolder
        psi.EnvironmentVariables("BQ_SQL_PORT") = SqlPort.ToString()
        psi.EnvironmentVariables("BQ_HOST_PORT") = HostPort.ToString()
        psi.EnvironmentVariables("BQ_WEB_PORT") = WebPort.ToString()
        psi.EnvironmentVariables("BQ_FCGI_PORT") = FastCgiPort.ToString()
        psi.EnvironmentVariables("BQ_SAMPLE") = ""
        Using p = Process.Start(psi)
            p.WaitForExit()
            If p.ExitCode <> 0 Then Throw New Exception("start.sh " & args & " failed")
        End Using
    End Sub

    Public ReadOnly Property ConnectionString As String
        Get
            Return "Data Source=127.0.0.1," & SqlPort & ";Initial Catalog=BQTest;User ID=sa;Password=sa"
        End Get
    End Property

    Public Function Open() As SqlConnection
        Dim cn As New SqlConnection(ConnectionString)
        cn.Open()
        Return cn
    End Function

    ' Runs the test's own SQL (data it loads, or a query's single value).
    Public Function Exec(ByVal sql As String) As Object
        Using cn = Open(), cmd As New SqlCommand(sql, cn)
            Return cmd.ExecuteScalar()
        End Using
    End Function

    ' An HTTP GET or (with a body) a JSON POST to the web server; the answer's text.
    Public Function Http(ByVal path As String, Optional ByVal json As String = Nothing) As String
        Using wc As New WebClient()
            wc.Encoding = Text.Encoding.UTF8
            If json Is Nothing Then Return wc.DownloadString("http://127.0.0.1:" & WebPort & path)
            wc.Headers(HttpRequestHeader.ContentType) = "application/json"
            Return wc.UploadString("http://127.0.0.1:" & WebPort & path, json)
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        RunStart("stop")
        Directory.Delete(RunFolder, True)
    End Sub
End Class
