Imports System.Reflection
Imports System.Threading

''' <summary>
''' The licence windows under Xvfb: registration against the licence stand-in (which always
''' refuses) and the licence tools window. A modal window on Mono disables every other open window,
''' so these run alone.
''' </summary>
<Collection("Forms")>
Public Class FormsTests

    ''' <summary>
    ''' Message boxes carry this organization as their title, which is how RunDialog tells them from
    ''' the window under test.
    ''' </summary>
    Private Const cOrganization As String = "Forms Test Org"
    ''' <summary>
    ''' The collection fixture is shared by all tests of the collection and gives the addresses of
    ''' the servers.
    ''' </summary>
    Private ReadOnly _Servers As ServersFixture

    Public Sub New(ivServers As ServersFixture)
        _Servers = ivServers
    End Sub

    Private Function NewLicense(ivWork As String) As obj_License
        Dim info As obj_AppInfo = Nothing, lic As obj_License = Nothing
        ' Website is the fixture's base address, so the licence's requests go to its server.
        obj_AppInfo.TryParse(New String() {"Type=Commercial", "Id=" & Guid.NewGuid.ToString, "Organization=" & cOrganization, "Name=Lasts Studio",
                                           "AppVersion=5.0.0", "Location=" & ivWork, "AppData=" & ivWork, "Website=" & _Servers.Url("")}, info)
        ' The licence is parsed from a list: the current UTC ticks, the app info and the
        ' dictionary's default properties.
        obj_License.TryParse(New List(Of Object) From {Date.UtcNow.Ticks, info, obj_Dictionary.DefaultProperties}, lic)
        info.Dispose()
        Return lic
    End Function

    ''' <summary>
    ''' Mono's WindowsFormsSynchronizationContext posts to the thread that made the process's first
    ''' control: this one posts to the form, so the form's Await continuations come back to its thread.
    ''' </summary>
    Private Class FormContext
        Inherits SynchronizationContext
        Private ReadOnly _Form As Form
        Public Sub New(ivForm As Form)
            _Form = ivForm
        End Sub
        Public Overrides Sub Post(d As SendOrPostCallback, state As Object)
            ' BeginInvoke queues the callback on the form's thread without waiting for it.
            _Form.BeginInvoke(d, state)
        End Sub
    End Class

    ''' <summary>
    ''' Shows the form modally on a thread of its own; every 200 ms a timer on its loop lets ivStep
    ''' play the user, and notes and closes any message box.
    ''' </summary>
    Private Shared Function RunDialog(ivMake As Func(Of Form), ivStep As Action(Of Form, Integer), iovBoxes As List(Of String)) As DialogResult
        ' The dialog thread writes the result, and it is read here only after Join returns.
        Dim result = DialogResult.None
        Dim ui As New Thread(
            Sub()
                ' The form and timer are made on the new thread, so their messages run on the loop
                ' that ShowDialog starts there.
                Using form = ivMake(), timer As New Windows.Forms.Timer With {.Interval = 200}
                    Dim ticks = 0, shown = False
                    AddHandler timer.Tick,
                        Sub()
                            ' ticks counts only after the form is shown, so the step sees tick 1
                            ' on the first tick after showing.
                            If shown Then ticks += 1
                            Dim box = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f IsNot form AndAlso f.Text = cOrganization)
                            If box IsNot Nothing Then
                                ' The box's text is read through reflection from the non-public
                                ' field msgbox_text; when no such field exists, Nothing is noted.
                                iovBoxes.Add(CStr(box.GetType.GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)?.GetValue(box)))
                                box.Close()
                            ElseIf ticks > 150 Then
                                form.Close()
                            ElseIf shown Then
                                ' The context is set on this thread before each step, so Await
                                ' continuations started by the step's clicks resume on the form.
                                SynchronizationContext.SetSynchronizationContext(New FormContext(form))
                                ivStep(form, ticks)
                            End If
                        End Sub
                    AddHandler form.Shown, Sub() shown = True
                    timer.Start()
                    ' ShowDialog runs the message loop and blocks this thread until the form
                    ' closes.
                    result = form.ShowDialog()
                End Using
            End Sub) With {.IsBackground = True}
        ui.Start()
        Assert.True(ui.Join(60000))
        Return result
    End Function

    <Fact>
    Public Sub UserRegistration_CodeSentThenInvalidCodeIsRefused()
        Dim work = Directory.CreateDirectory(Path.Combine(Path.GetTempPath, "lsreg_" & Guid.NewGuid.ToString("N"))).FullName
        Try
            Using lic = NewLicense(work)
                Dim codeStep As String = Nothing, boxes As New List(Of String)
                Dim result = RunDialog(Function() New wf_UserRegistration(lic),
                    Sub(f, tick)
                        Dim form = CType(f, wf_UserRegistration)
                        ' On the first tick the contact fields are filled and a code is requested.
                        If tick = 1 Then
                            form.tbContact_Name.Text = "Ada Lovelace"
                            form.tbContact_Organization.Text = "Analytical Lasts"
                            form.tbContact_Email.Text = "ada@example.com"
                            form.btContact_GetCode.PerformClick()
                        ElseIf form.pnCode.Enabled AndAlso codeStep Is Nothing Then
                            codeStep = form.lbTop_Label.Text
                            form.tbCode_Code.Text = "123 456"
                        End If
                    End Sub, boxes)
                ' The server refuses the code, and exactly one box with this text appears.
                Assert.Equal({"Invalid or expired code."}, boxes)
                Assert.Equal("Please check your inbox and enter the code below to activate your license.", codeStep)
                Assert.Equal(DialogResult.Cancel, result)
                ' Since the registration failed, no local licence file exists.
                Assert.False(lic.LocalLocation.Exists)
            End Using
        Finally
            Directory.Delete(work, True)
        End Try
    End Sub

    <Fact>
    Public Sub LicenseTools_OpensAndShowsTheLicenceApp()
        Dim work = Directory.CreateDirectory(Path.Combine(Path.GetTempPath, "lstools_" & Guid.NewGuid.ToString("N"))).FullName
        Try
            Using lic = NewLicense(work)
                Dim shown As String() = Nothing, boxes As New List(Of String)
                RunDialog(Function() New wf_LicenseTools(lic.AppInfo, lic.Dictionary),
                    Sub(f, tick)
                        Dim form = CType(f, wf_LicenseTools)
                        ' The step closes the form on its first call, so these values are taken
                        ' once.
                        shown = {form.tbApp_Id.Text, form.tbApp_RemoteFiles.Text, form.cbState_ValidationState.Text}
                        ' The window's session licence runs a timer of its own: stop it with the window.
                        CType(GetType(wf_LicenseTools).GetField("_SessionLicense", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(form), obj_License)?.Dispose()
                        form.Close()
                    End Sub, boxes)
                Assert.Empty(boxes)
                ' The tools window shows the app's Id, the files address built from the Website,
                ' and the state "Unset".
                Assert.Equal({lic.AppInfo.Id.ToString, _Servers.Url("lasts_studio/5/files"), "Unset"}, shown)
            End Using
        Finally
            Directory.Delete(work, True)
        End Try
    End Sub

End Class

''' <summary>
''' The collection runs apart from all other tests, and its fixture is made once for its tests.
''' </summary>
<CollectionDefinition("Forms", DisableParallelization:=True)>
Public Class FormsCollection
    Implements ICollectionFixture(Of ServersFixture)
End Class
