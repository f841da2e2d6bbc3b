''' <summary>
''' The plug-in core's lifecycle: load in the host stand-in, document data, licence gate, help.
''' </summary>
<Collection("PlugIn")>
Public Class LifecycleTests

    ''' <summary>
    ''' The shared fixture exposes the loaded plug-in and its load result, which the tests read.
    ''' </summary>
    Private ReadOnly _Fixture As PlugInFixture

    Public Sub New(ivFixture As PlugInFixture)
        _Fixture = ivFixture
    End Sub

    <Fact>
    Public Sub Host_LoadsThePlugInAndRunsTypedCommands()
        ' Five levels up from the test binaries is the repository root, where the host build lies.
        Dim vRoot = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", ".."))
        ' The host runs under mono. Shell execute is off because redirecting standard input and
        ' output requires that.
        Dim vInfo As New ProcessStartInfo("mono", $"""{Path.Combine(vRoot, "stubs", "Rhino", "bin", "Debug", "net48", "Rhino.exe")}""") With {
            .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True}
        Using vHost = Process.Start(vInfo)
            ' The test types three commands, and the final _Exit is what ends the process so that
            ' ReadToEnd can return.
            vHost.StandardInput.WriteLine("_Polyline name=bottom 0,0,0 40,0,0 40,40,0 close")
            vHost.StandardInput.WriteLine("_List")
            vHost.StandardInput.WriteLine("_Exit")
            ' The output is read to the end before waiting, so a full output pipe cannot block the
            ' host.
            Dim vOutput = vHost.StandardOutput.ReadToEnd
            ' The host must exit within 30 seconds.
            Assert.True(vHost.WaitForExit(30000))
            Assert.Contains("Plug-in LastsStudio 5.0.0.0: Success", vOutput)
            ' The host reports 47 commands registered by the plug-in.
            Assert.Contains("47 commands", vOutput)
            Assert.Contains("Curve 'bottom' layer Default box 0,0,0 - 40,40,0", vOutput)
        End Using
        ' The fixture's own in-process load also succeeded.
        Assert.Equal(Rhino.PlugIns.LoadReturnCode.Success, _Fixture.LoadResult)
    End Sub

    <Fact>
    Public Sub DocumentData_SurvivesSaveAndOpen()
        Dim vDoc As New RhinoDoc
        md_Plugin.Store(vDoc).Add(New XElement("Lasts", New XElement("Last", New XAttribute("Name", "Derby 42"))))
        Dim vStream As New MemoryStream
        ' The store is written through the plug-in's document write path into memory.
        HostUtils.WriteDocument(_Fixture.PlugIn, vDoc, New FileIO.BinaryArchiveWriter(vStream), New FileIO.FileWriteOptions)
        ' The stream is rewound so the reader starts at the written data.
        vStream.Position = 0
        Dim vOpened As New RhinoDoc
        ' The data is read into a second, empty document, so the value can only come from the
        ' archive.
        HostUtils.ReadDocument(_Fixture.PlugIn, vOpened, New FileIO.BinaryArchiveReader(vStream), New FileIO.FileReadOptions)
        Assert.Equal("Derby 42", md_Plugin.Store(vOpened).Element("Lasts").Element("Last").Attribute("Name").Value)
    End Sub

    <Fact>
    Public Sub LicenceGate_RefusesWithTheServersAnswer()
        ' Waiting first ensures the gate has the server's answer to refuse with.
        _Fixture.WaitForLicence()
        Dim vResult As Result
        ' The command is run directly through the host in scripted mode, with a new document, and
        ' its printed text is captured.
        Dim vPrinted = PlugInFixture.Printed(Sub() vResult = HostUtils.RunCommand(HostUtils.FindCommand("lsCreateLast"), New RhinoDoc, RunMode.Scripted))
        Assert.Equal(Result.Failure, vResult)
        Assert.Contains("Registration required.", vPrinted)
        ' The refusal carries the server's answer rather than the "not available yet" text.
        Assert.DoesNotContain("not available yet", vPrinted)
    End Sub

    <Fact>
    Public Sub OnHelp_PrintsTheCommandsHelpAddress()
        ' Asks the host for the command's help, and the printed address ends in the lowercased
        ' command name.
        Dim vPrinted = PlugInFixture.Printed(Sub() HostUtils.CommandHelp(HostUtils.FindCommand("lsAbout")))
        Assert.Contains("http://127.0.0.1:8181/lasts_studio/5/help/lsabout", vPrinted)
    End Sub

End Class
