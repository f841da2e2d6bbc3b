''' <summary>
''' Starts the servers stand-in (stubs/Servers) with a temp root on the ports App.config points
''' lib.net at: HTTP 127.0.0.1:8182, NTP 127.0.0.1:8124.
''' </summary>
Public Class ServersFixture
    Implements IDisposable

    Public Const Port As Integer = 8182
    Public ReadOnly Property Root As String = Path.Combine(Path.GetTempPath, "lsnet_servers_" & Guid.NewGuid.ToString("N"))
    Private ReadOnly _Servers As Process

    Public Sub New()
        Directory.CreateDirectory(Root)
        _Servers = Process.Start(New ProcessStartInfo("mono", $"""{Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Servers.exe")}"" --port {Port} --ntp-port 8124 --root ""{Root}""") With {
            .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True})
        If Not If(_Servers.StandardOutput.ReadLine(), "").StartsWith("ready") Then Throw New InvalidOperationException($"The servers stand-in did not start on port {Port}.")
        ' The stand-in logs each request: keep reading so its output never blocks it.
        _Servers.StandardOutput.ReadToEndAsync()
    End Sub

    Public Function Url(ivPath As String) As String
        Return $"http://127.0.0.1:{Port}/{ivPath}"
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        _Servers.StandardInput.Close()
        If Not _Servers.WaitForExit(5000) Then _Servers.Kill()
        Directory.Delete(Root, True)
    End Sub

End Class

<CollectionDefinition("Servers")>
Public Class ServersCollection
    Implements ICollectionFixture(Of ServersFixture)
End Class
