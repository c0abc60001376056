''' <summary>
''' Starts the stand-in server (stubs/GstApiServer) as a child process on a free port with
''' GstApiSeed.json, points the library's central API and TaxPro servers at it, stops it at Dispose.
''' </summary>
Public Class GstApiStandIn
    Implements IDisposable
    Public ReadOnly Url As String
    Private ReadOnly server As Process

    Public Sub New()
        Dim probe As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        probe.Start()
        Dim port As Integer = CType(probe.LocalEndpoint, Net.IPEndPoint).Port
        probe.Stop()
        Dim dir As String = AppDomain.CurrentDomain.BaseDirectory
        server = Process.Start(New ProcessStartInfo("mono", $"""{IO.Path.Combine(dir, "GstApiServer.exe")}"" {port} ""{IO.Path.Combine(dir, "GstApiSeed.json")}""") With {
            .UseShellExecute = False, .RedirectStandardOutput = True})
        If server.StandardOutput.ReadLine() Is Nothing Then Throw New InvalidOperationException("GstApiServer did not start")
        Url = "http://127.0.0.1:" & port
        clsMainM.apiUrl = Url
        clsMainM.TaxProServers = {Url}
    End Sub

    ''' <summary>A GET of the central API, as its JSON.</summary>
    Public Function GetJson(path As String) As Newtonsoft.Json.Linq.JToken
        Using client As New Net.WebClient
            Return Newtonsoft.Json.Linq.JToken.Parse(client.DownloadString(Url & path))
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        server.Kill()
        server.WaitForExit()
        server.Dispose()
    End Sub
End Class
