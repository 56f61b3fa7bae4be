Imports System.IO
Imports System.Net
Imports System.Net.Sockets

''' <summary>Starts the SQL Server stand-in from stubs/ on a free port, with user sa and password Secret1!.</summary>
Public Class SqlServerStandIn
    Implements IDisposable

    Public ReadOnly Port As Integer
    Private ReadOnly server As Process

    Public Sub New()
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Port = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Dim exe As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SqlServerStub.exe")
        server = Process.Start(New ProcessStartInfo("mono", $"""{exe}"" {Port} sa Secret1!") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        server.StandardOutput.ReadLine()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        server.Kill()
    End Sub
End Class
