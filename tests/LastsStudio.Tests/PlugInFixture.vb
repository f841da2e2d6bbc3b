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
        AppConfigSettingsAttribute.Apply()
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

    ''' <summary>
    ''' Runs a command's routine behind the licence gate in a new active document, answering its
    ''' prompts with ivAnswers; ivPrinted gets what it printed.
    ''' </summary>
    Public Shared Function Run(ivCommand As String, ivAnswers As String, Optional ByRef ivPrinted As String = Nothing) As Result
        Dim vResult As Result
        Rhino.Input.HostInput.Clear()
        Rhino.Input.HostInput.Push(ivAnswers)
        ivPrinted = Printed(Sub() vResult = md_Plugin.Dispatch(ivCommand, RhinoDoc.ActiveDoc, RunMode.Scripted))
        Return vResult
    End Function

    ''' <summary>
    ''' A new active document holding a right-foot last: the bottom outline "bottom" (heel at
    ''' X = 0), the body "body" (a box mesh) and the side view "side" in world XZ.
    ''' </summary>
    Public Shared Function NewLastDocument() As RhinoDoc
        Dim vDoc As New RhinoDoc
        HostUtils.SetActiveDoc(vDoc)
        Dim vOutline = {New Point3d(0, 0, 0), New Point3d(15, -28, 0), New Point3d(60, -32, 0), New Point3d(120, -35, 0), New Point3d(180, -48, 0), New Point3d(235, -38, 0),
                        New Point3d(262, -5, 0), New Point3d(250, 25, 0), New Point3d(200, 45, 0), New Point3d(140, 35, 0), New Point3d(80, 30, 0), New Point3d(20, 25, 0)}
        vDoc.Objects.AddCurve(NurbsCurve.Create(True, 3, vOutline), New DocObjects.ObjectAttributes With {.Name = "bottom"})
        vDoc.Objects.AddMesh(Mesh.CreateFromBox(New BoundingBox(New Point3d(0, -50, 0), New Point3d(265, 50, 120)), 1, 1, 1), New DocObjects.ObjectAttributes With {.Name = "body"})
        vDoc.Objects.AddCurve(NurbsCurve.Create(False, 3, {New Point3d(-5, 0, 30), New Point3d(60, 0, 20), New Point3d(150, 0, 2), New Point3d(220, 0, 0), New Point3d(270, 0, 8)}), New DocObjects.ObjectAttributes With {.Name = "side"})
        Return vDoc
    End Function

    Public Shared Function Named(ivDoc As RhinoDoc, ivName As String) As DocObjects.RhinoObject
        Return ivDoc.Objects.First(Function(o) o.Attributes.Name = ivName)
    End Function

    Public Shared Function OnLayer(ivDoc As RhinoDoc, ivLayerPath As String) As List(Of DocObjects.RhinoObject)
        Return ivDoc.Objects.Where(Function(o) ivDoc.Layers(o.Attributes.LayerIndex).FullPath = ivLayerPath).ToList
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
