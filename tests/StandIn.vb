Imports System.Data.SqlClient
Imports System.Diagnostics
Imports System.IO
Imports System.Net
Imports System.Net.Sockets

' Starts the program through start.sh on ports of its own with a fresh database that holds no sample data.
Public Class StandIn
    Implements IDisposable

    Public ReadOnly Root As String
    Public ReadOnly RunFolder As String
    Public ReadOnly SqlPort As Integer

    Public Sub New()
        Root = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", ".."))
        RunFolder = Path.Combine(Path.GetTempPath(), "bqtest-" & Guid.NewGuid().ToString("N"))
        SqlPort = FreePort()
        RunStart("")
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

    Public Sub Dispose() Implements IDisposable.Dispose
        RunStart("stop")
    End Sub
End Class
