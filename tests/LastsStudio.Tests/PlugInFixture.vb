Imports System.Threading
Imports Rhino.PlugIns

''' <summary>
''' Starts the servers stand-in on 127.0.0.1:8181 and loads the plug-in with all its commands, as
''' the host does, once for every test of the collection.
''' </summary>
Public Class PlugInFixture
    Implements IDisposable

    Public ReadOnly Property PlugIn As Lasts_Studio.LastsStudioPlugin
    Public ReadOnly Property LoadResult As LoadReturnCode
    Public ReadOnly Property LoadError As String
    Public ReadOnly Property ServerRoot As String = Path.Combine(Path.GetTempPath, "ls_servers_" & Guid.NewGuid.ToString("N"))
    Private ReadOnly _Servers As Process

    Public Sub New()
        Directory.CreateDirectory(ServerRoot)
        _Servers = StartMono("Servers.exe", $"--port 8181 --root ""{ServerRoot}""")
        _Servers.StandardOutput.ReadLine()

        _PlugIn = New Lasts_Studio.LastsStudioPlugin()
        For Each vType In GetType(Lasts_Studio.LastsStudioPlugin).Assembly.GetExportedTypes.Where(Function(t) GetType(Command).IsAssignableFrom(t))
            Activator.CreateInstance(vType)
        Next
        Dim vError As String = Nothing
        _LoadResult = HostUtils.LoadPlugIn(_PlugIn, vError)
        _LoadError = vError
    End Sub

    Public Shared Function StartMono(ivExe As String, ivArgs As String) As Process
        Dim vInfo As New ProcessStartInfo("mono", $"""{Path.Combine(AppDomain.CurrentDomain.BaseDirectory, ivExe)}"" {ivArgs}") With {
            .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True}
        Return Process.Start(vInfo)
    End Function

    ''' <summary>
    ''' The licence settles in the background after load; this waits until it has the server's
    ''' answer.
    ''' </summary>
    Public Sub WaitForLicence()
        Dim vUntil = Date.Now.AddSeconds(30)
        While md_Plugin.License.UserAction <> [lib].net.obj_License.eUserAction.RegistrationRequired AndAlso Date.Now < vUntil
            Thread.Sleep(100)
        End While
    End Sub

    ''' <summary>
    ''' Runs ivAction and returns what it printed on the command line.
    ''' </summary>
    Public Shared Function Printed(ivAction As Action) As String
        Dim vOut = Console.Out
        Dim vWriter As New StringWriter
        Console.SetOut(vWriter)
        Try
            ivAction()
        Finally
            Console.SetOut(vOut)
        End Try
        Return vWriter.ToString
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        HostUtils.ShutdownPlugIn(_PlugIn)
        _Servers.StandardInput.Close()
        If Not _Servers.WaitForExit(5000) Then _Servers.Kill()
        Directory.Delete(ServerRoot, True)
    End Sub

End Class

<CollectionDefinition("PlugIn")>
Public Class PlugInCollection
    Implements ICollectionFixture(Of PlugInFixture)
End Class
