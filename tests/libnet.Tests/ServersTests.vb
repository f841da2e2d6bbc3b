Imports System.Net

''' <summary>
''' lib.net's jobs against the servers stand-in: downloads, posts, NTP, public address, updates.
''' </summary>
<Collection("Servers")>
Public Class ServersTests

    ''' <summary>
    ''' One server process is shared by every test in the "Servers" collection. Each test writes the
    ''' files it needs into its Root.
    ''' </summary>
    Private ReadOnly _Servers As ServersFixture

    Public Sub New(ivServers As ServersFixture)
        _Servers = ivServers
    End Sub

    ''' <summary>
    ''' Writes ivSize random bytes into the served root under ivName and returns them, so the test
    ''' can compare them with what it downloads. Seeding Random with the size makes the content the
    ''' same for a given size. A size of 0 gives an empty array.
    ''' </summary>
    Private Function ServedFile(ivName As String, ivSize As Integer) As Byte()
        Dim data(ivSize - 1) As Byte
        Call New Random(ivSize).NextBytes(data)
        File.WriteAllBytes(Path.Combine(_Servers.Root, ivName), data)
        Return data
    End Function

    ''' <summary>
    ''' A context that runs what is posted to it on one thread, as a UI thread does.
    ''' </summary>
    Private NotInheritable Class OneThreadContext
        Inherits Threading.SynchronizationContext
        ''' <summary>
        ''' Post only queues work here. The thread started by OnUiThread drains the queue, so posted
        ''' continuations run one at a time on that thread.
        ''' </summary>
        Public ReadOnly Posted As New Concurrent.BlockingCollection(Of Action)
        Public Overrides Sub Post(d As Threading.SendOrPostCallback, state As Object)
            Posted.Add(Sub() d(state))
        End Sub
    End Class

    ''' <summary>
    ''' Starts ivJob on a thread with a OneThreadContext and runs what it posts; Nothing when the
    ''' job has not ended within 20 s (the thread is blocked).
    ''' </summary>
    Private Shared Function OnUiThread(Of T)(ivJob As Func(Of Task(Of T))) As Task(Of T)
        ' Set on the worker thread and read only after Join has returned True, once that thread
        ' has ended.
        Dim job As Task(Of T) = Nothing
        Dim ui As New Threading.Thread(Sub()
                                           Dim context As New OneThreadContext
                                           Threading.SynchronizationContext.SetSynchronizationContext(context)
                                           job = ivJob()
                                           ' When the job ends, the queue is closed, which ends
                                           ' the loop below and lets the thread exit. If the job
                                           ' instead blocks the thread while waiting for a
                                           ' continuation posted to this queue, the loop never
                                           ' runs it and Join times out.
                                           job.ContinueWith(Sub(done) context.Posted.CompleteAdding())
                                           ' Each posted callback runs in turn on this thread, the
                                           ' way a UI message loop works.
                                           For Each work In context.Posted.GetConsumingEnumerable() : work() : Next
                                       End Sub) With {.IsBackground = True}
        ui.Start()
        ' Join returns False after 20 s, and then Nothing is returned. When it returns True, the
        ' job has already completed.
        Return If(ui.Join(20000), job, Nothing)
    End Function

    <Fact>
    Public Async Function Download_ReportsProgressUpToTheWholeFile() As Task
        Dim data = ServedFile("template.zip", 100000)
        Dim work = New DirectoryInfo(Path.Combine(Path.GetTempPath, "lsdl_" & Guid.NewGuid.ToString("N")))
        Dim progress As New List(Of Tuple(Of Long, Long, Double))
        Try
            Using download As New obj_Download(New Uri(_Servers.Url("template.zip")), work)
                ' Each report is stored as (received, total, percent). The last report must be
                ' (100000, 100000, 100.0) and must not be the only one.
                AddHandler download.OnProgressChanged, Sub(r, t, p) progress.Add(Tuple.Create(r, t, p))
                Assert.Equal(lib_Remote.eDownloadResult.Success, Await download.StartDownloadAsync())
                Assert.Equal(data, File.ReadAllBytes(download.FilePath.FullName))
            End Using
            Assert.True(progress.Count > 1)
            Assert.Equal(Tuple.Create(100000L, 100000L, 100.0), progress.Last)
            ' missing.zip is never written to the root, so obj_Download must report
            ' FileUnreachable.
            Using missing As New obj_Download(New Uri(_Servers.Url("missing.zip")), work)
                Assert.Equal(lib_Remote.eDownloadResult.FileUnreachable, Await missing.StartDownloadAsync())
            End Using
            Using onUi As New obj_Download(New Uri(_Servers.Url("template.zip")), work)
                ' The same download is started from a thread with a one-thread context. A null job
                ' means it blocked that thread.
                Dim job = OnUiThread(Function() onUi.StartDownloadAsync())
                Assert.True(job IsNot Nothing, "The download blocks the UI thread.")
                ' Reading Result cannot block here, because a non-null job has already finished.
                Assert.Equal(lib_Remote.eDownloadResult.Success, job.Result)
            End Using
        Finally
            ' Runs even when an assertion fails, so no temp folder is left behind.
            If work.Exists Then work.Delete(True)
        End Try
    End Function

    <Fact>
    Public Async Function Remote_FileExistsAndDownloadFile() As Task
        Dim data = ServedFile("part.bin", 5000)
        Dim work = New DirectoryInfo(Path.Combine(Path.GetTempPath, "lsrm_" & Guid.NewGuid.ToString("N")))
        Try
            Assert.True(Await lib_Remote.FileExists(_Servers.Url("part.bin"), 5000))
            Assert.False(Await lib_Remote.FileExists(_Servers.Url("none.bin"), 5000))
            ' The directory overload saves the file under the URL's file name, as the read-back on
            ' the next line expects.
            Assert.Equal(lib_Remote.eDownloadResult.Success, Await lib_Remote.DownloadFile(New Uri(_Servers.Url("part.bin")), work))
            Assert.Equal(data, File.ReadAllBytes(Path.Combine(work.FullName, "part.bin")))
            ' The timeout overload returns the result and the bytes as a tuple. A missing file
            ' gives DownloadFailed here, not FileUnreachable.
            Dim bytes = Await lib_Remote.DownloadFile(_Servers.Url("part.bin"), 5000)
            Assert.Equal(lib_Remote.eDownloadResult.Success, bytes.Item1)
            Assert.Equal(data, bytes.Item2)
            Assert.Equal(lib_Remote.eDownloadResult.DownloadFailed, (Await lib_Remote.DownloadFile(_Servers.Url("none.bin"), 5000)).Item1)
        Finally
            If work.Exists Then work.Delete(True)
        End Try
    End Function

    <Fact>
    Public Async Function Remote_PostRequestAndValidateUser() As Task
        ' One user:password line, ending with LF, for the validate endpoint.
        File.WriteAllText(Path.Combine(_Servers.Root, "users.txt"), "ada:s3cret" & vbLf)
        Dim answer As String = Nothing
        ' The echo endpoint answers with the posted fields as name=value lines joined by LF, in
        ' the order the dictionary was filled.
        Assert.Equal(lib_Remote.eDownloadResult.Success, lib_Remote.PostRequest(_Servers.Url("echo"), New Dictionary(Of String, String) From {{"Size", "42"}, {"Name", "Ada L"}}, 5000, answer))
        Assert.Equal("Size=42" & vbLf & "Name=Ada L", answer)
        Assert.Equal(lib_Remote.eDownloadResult.FileUnreachable, lib_Remote.PostRequest(_Servers.Url("nowhere"), New Dictionary(Of String, String), 5000, answer))
        ' Port 0 lets the OS pick a free port. The listener accepts connections but never answers,
        ' so the 500 ms timeout expires and DownloadFailed is expected.
        Dim silent As New Sockets.TcpListener(IPAddress.Loopback, 0)
        silent.Start()
        Dim silentUrl = $"http://127.0.0.1:{CType(silent.LocalEndpoint, IPEndPoint).Port}/"
        Assert.Equal(lib_Remote.eDownloadResult.DownloadFailed, lib_Remote.PostRequest(silentUrl, New Dictionary(Of String, String), 500, answer))
        silent.Stop()
        ' After Stop nothing listens on the port, so the connection is refused and
        ' ServerUnreachable is expected.
        Assert.Equal(lib_Remote.eDownloadResult.ServerUnreachable, lib_Remote.PostRequest(silentUrl, New Dictionary(Of String, String), 5000, answer))
        Assert.True(Await lib_Remote.ValidateUser(_Servers.Url("validate"), "ada", "s3cret"))
        ' The same password with different case must be rejected.
        Assert.False(Await lib_Remote.ValidateUser(_Servers.Url("validate"), "ada", "S3CRET"))
    End Function

    <Fact>
    Public Sub Remote_NtpTimeAndPublicIP()
        ' The fixture's NTP port answers, and the result must be within 5 s of the local UTC
        ' clock.
        Assert.InRange(lib_Remote.GetNtpTime(), Date.UtcNow.AddSeconds(-5), Date.UtcNow.AddSeconds(5))
        Assert.Equal(IPAddress.Loopback, lib_Remote.GetPublicIP(5000))
    End Sub

    <Fact>
    Public Async Function AppUpdates_FindsANewerVersionThenUpToDate() As Task
        ' One temp folder serves as both Location and AppData of the parsed app info.
        Dim work = Directory.CreateDirectory(Path.Combine(Path.GetTempPath, "lsupd_" & Guid.NewGuid.ToString("N"))).FullName
        Dim yaks = Directory.CreateDirectory(Path.Combine(_Servers.Root, "yak"))
        Dim info As obj_AppInfo = Nothing
        Try
            ' TryParse reads key=value lines. Website points at the served root, where the package
            ' files are written below.
            Assert.True(obj_AppInfo.TryParse(New String() {"Type=Commercial", "Id=" & Guid.NewGuid.ToString, "Organization=Org", "Name=Lasts Studio",
                                                           "AppVersion=5.2.1", "Location=" & work, "AppData=" & work, "Website=" & _Servers.Url("")}, info))
            ' The current version is 5.2.1. The test expects 5.3.0 to be reported as LastSRVersion
            ' and 6.0.0 as LastVersion. The files are empty because only their names are checked.
            For Each name In {"lasts-studio-5.2.1-rh7_0-any.yak", "lasts-studio-5.3.0-rh7_0-any.yak", "lasts-studio-6.0.0-rh8_0-any.yak"}
                File.WriteAllText(Path.Combine(yaks.FullName, name), "")
            Next
            Using updates As New obj_AppUpdates(info, obj_Dictionary.DefaultProperties)
                ' The first check runs on the one-thread context to catch a check that blocks the
                ' UI thread. The second runs on the test's own thread.
                Dim job = OnUiThread(Function() updates.CheckUpdates(0))
                Assert.True(job IsNot Nothing, "The update check blocks the UI thread.")
                ' EventsLog is joined into the failure message to show why a check returned False.
                Assert.True(job.Result, String.Join("; ", updates.EventsLog))
                Assert.True(Await updates.CheckUpdates(0), String.Join("; ", updates.EventsLog))
                ' Both kinds of update are reported together as combined flags.
                Assert.Equal(obj_AppUpdates.eCheckUpdatesResult.VersionAvailable Or obj_AppUpdates.eCheckUpdatesResult.SRAvailable, updates.CheckResult)
                Assert.Equal(New Version(6, 0, 0), updates.LastVersion)
                Assert.Equal(New Version(5, 3, 0), updates.LastSRVersion)
                ' With both newer files gone, only 5.2.1 remains, which equals AppVersion, so both
                ' results turn to up to date.
                File.Delete(Path.Combine(yaks.FullName, "lasts-studio-5.3.0-rh7_0-any.yak"))
                File.Delete(Path.Combine(yaks.FullName, "lasts-studio-6.0.0-rh8_0-any.yak"))
                Assert.True(Await updates.CheckUpdates(0))
                Assert.Equal(obj_AppUpdates.eCheckUpdatesResult.VersionUptodate Or obj_AppUpdates.eCheckUpdatesResult.SRUptodate, updates.CheckResult)
            End Using
        Finally
            ' TryParse may leave info as Nothing, hence the null-conditional call.
            info?.Dispose()
            yaks.Delete(True)
            Directory.Delete(work, True)
        End Try
    End Function

End Class
