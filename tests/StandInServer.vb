Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection

''' <summary>
''' Starts the SQL Server stand-in in stubs/SqlServer with example/Products.sql on a free port, for
''' the tests that bind through it, and stops it when they are done.
''' </summary>
Public Class StandInServer
    Implements IDisposable

    Public ReadOnly ConnectionString As String
    Private ReadOnly Server As Process

    Public Sub New()
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Dim paths = GetType(StandInServer).Assembly.GetCustomAttributes(Of AssemblyMetadataAttribute)().ToDictionary(Function(a) a.Key, Function(a) a.Value)
        Server = Process.Start(New ProcessStartInfo("dotnet", $"""{paths("StandIn")}"" {port} ""{paths("Products")}""") With {
            .UseShellExecute = False, .RedirectStandardOutput = True})
        Server.StandardOutput.ReadLine()
        ConnectionString = $"Data Source=127.0.0.1,{port};User ID=sa;Password=stand-in"
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Server.Kill()
    End Sub
End Class
