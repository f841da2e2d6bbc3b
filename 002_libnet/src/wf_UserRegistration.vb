' Runs a registration dialog that collects a name, organization and email, then confirms them with
' a code sent by a server. The form fills its boxes from _Contact once it is shown, then checks
' each box as the user types. Get code posts a CODE_REQUEST to the product's action.php and, on
' CODE_SENT, unlocks the code panel. Typing a six-digit code posts a CODE_CHECK. A long enough
' reply is handed to the license object to save, and only that success sets DialogResult.OK.
' _IsUpdating stops validation while the boxes are being filled.
Imports System.Net.Mail
Imports System.Text.RegularExpressions

Public Class wf_UserRegistration
    Public Structure sContact
        ''' <summary> Name </summary>
        Public Name As String

        ''' <summary> Organization </summary>
        Public Organization As String


        Public eMail As MailAddress

    End Structure

    ''' <summary>
    ''' Written by Menu_CheckData from the trimmed textbox values, and read by both server requests.
    ''' </summary>
    Private _Contact As sContact

    ''' <summary>
    ''' Being a structure, the value returned is a copy, so callers cannot change the form's own
    ''' contact data through it.
    ''' </summary>
    Public ReadOnly Property Contact As sContact
        Get
            Return _Contact
        End Get
    End Property

#Region "Form Sub/Function"

    Private _License As obj_License

    ''' <summary>
    ''' Starts True so that TextChanged events raised before Menu_ShowData runs skip validation.
    ''' </summary>
    Private _IsUpdating As Boolean = True

    Public Sub New(ByVal ivLicense As obj_License)

        ' Made by Windows
        Me.InitializeComponent()
        ' Made by Windows - END


        Me.SuspendLayout()

        Try

            ' The throw is caught below, which shows the message and closes the form; the message
            ' box uses _License? because _License is still Nothing on this path.
            If (ivLicense Is Nothing) Then Throw New ArgumentException("ivLicense = Nothing")

            '-----------------------------------------
            ' Passaggio variabili
            '-----------------------------------------

            _License = ivLicense

            '-----------------------------------------------------------------------------------

            '-----------------------------------------
            ' Form
            '-----------------------------------------

            Me.Text = "User registration"

            '-----------------------------------------------------------------------------------

            '-----------------------------------------
            ' Pulsanti
            '-----------------------------------------

            btCancel.Text = _License.Dictionary?.Get("Cancel")
            btOK.Text = _License.Dictionary?.Get("OK")

            ' Cancel is the default result, and only a saved server license replaces it with OK.
            Me.DialogResult = DialogResult.Cancel

            '-----------------------------------------------------------------------------------

            '-----------------------------------------
            ' Contact
            '-----------------------------------------

            lbTop_Header.Text = _License.Dictionary?.Get("End-User Registration")
            lbTop_Label.Text = _License.Dictionary?.Get("Please fill the data below to generate the license.")

            lbContact_Name.Text = _License.Dictionary?.Get("Name")
            lbContact_Organization.Text = _License.Dictionary?.Get("Organization")
            lbContact_Email.Text = _License.Dictionary?.Get("email")

            btContact_GetCode.Text = _License.Dictionary?.Get("Get code")

            '-----------------------------------------------------------------------------------

            '-----------------------------------------
            ' Code
            '-----------------------------------------

            lvCode_Code.Text = _License.Dictionary?.Get("Code")

            btCode_ActivateLicense.Text = _License.Dictionary?.Get("Activate license")

            '-----------------------------------------------------------------------------------

        Catch ex As Exception
            MessageBox.Show(ex.Message & Environment.NewLine & ex.StackTrace, _License?.AppInfo.Organization, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Me.Close()
        End Try

        Me.ResumeLayout()

    End Sub

#End Region

    Private Sub Me_Load(sender As Object, e As EventArgs) Handles Me.Load

    End Sub

    Private Sub Me_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        Try

            ' Filling is done on Shown rather than Load because Menu_CheckData returns early while
            ' the form is not yet visible.
            Menu_ShowData()

        Catch ex As Exception

        End Try
    End Sub

    Private Sub Me_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing

    End Sub

    Private Sub btOK_Click(sender As Object, e As EventArgs) Handles btOK.Click

    End Sub

    Private Sub btCancel_Click(sender As Object, e As EventArgs) Handles btCancel.Click

        Me.DialogResult = DialogResult.Cancel

    End Sub

    Private Sub Menu_ShowData()

        Try

            ' The flag stops the three Text assignments below from each running a validation; a
            ' single check runs at the end instead.
            _IsUpdating = True

            tbContact_Name.Text = _Contact.Name
            tbContact_Organization.Text = _Contact.Organization
            ' A Nothing eMail gives a Nothing address, which leaves the box empty.
            tbContact_Email.Text = _Contact.eMail?.Address

        Catch ex As Exception

        End Try

        _IsUpdating = False

        Menu_CheckData()

    End Sub

    Private Function Menu_CheckData() As Boolean

        ' A hidden form, or one that is being filled, returns False and leaves the Get code
        ' button's state as it was.
        If (Not Me.Visible) Then Return False

        If (_IsUpdating) Then Return False

        Dim vErrors As Integer = 0

        Try

            _IsUpdating = True

            _Contact.Name = tbContact_Name.Text.Trim
            ' Length is measured after Trim, so "  Al " becomes "Al", has 2 characters and counts
            ' as an error.
            If (String.IsNullOrWhiteSpace(_Contact.Name) OrElse _Contact.Name.Length < 3) Then
                vErrors += 1
                lbContact_Name.ForeColor = Color.Red
                Tip.SetToolTip(lbContact_Name, _License.Dictionary?.Get("Please enter your full name (minimum 3 characters)."))
            Else
                lbContact_Name.ForeColor = SystemColors.ControlText
                Tip.SetToolTip(lbContact_Name, "")
            End If

            _Contact.Organization = tbContact_Organization.Text.Trim
            If (String.IsNullOrWhiteSpace(_Contact.Organization) OrElse _Contact.Organization.Length < 3) Then
                vErrors += 1
                lbContact_Organization.ForeColor = Color.Red
                Tip.SetToolTip(lbContact_Organization, _License.Dictionary?.Get("Please enter your company name (minimum 3 characters)."))
            Else
                lbContact_Organization.ForeColor = SystemColors.ControlText
                Tip.SetToolTip(lbContact_Organization, "")
            End If

            ' The box is judged by lib_Parse.EmailTryParse's result, and a failed parse marks the
            ' label red.
            If (Not lib_Parse.EmailTryParse(tbContact_Email.Text, _Contact.eMail)) Then
                vErrors += 1
                lbContact_Email.ForeColor = Color.Red
                Tip.SetToolTip(lbContact_Email, _License.Dictionary?.Get("Please enter a valid professional email address."))
            Else
                lbContact_Email.ForeColor = SystemColors.ControlText
                Tip.SetToolTip(lbContact_Email, "")
            End If

        Catch ex As Exception
            ' Any exception during the checks counts as one error, so Get code stays disabled.
            vErrors += 1
        End Try

        _IsUpdating = False

        ' Get code is usable only when all three fields pass.
        btContact_GetCode.Enabled = (vErrors = 0)

        Return (vErrors = 0)

    End Function

    Private Sub tbContactData_TextChanged(sender As Object, e As EventArgs) Handles tbContact_Email.TextChanged, tbContact_Name.TextChanged, tbContact_Organization.TextChanged

        Menu_CheckData()

    End Sub

    Private Sub btContact_GetCode_Click(sender As Object, e As EventArgs) Handles btContact_GetCode.Click

        Try

            ' Checking again just before sending makes _Contact match the current textbox values.
            If (Not Menu_CheckData()) Then Return

            RequestRegistrationCode()

        Catch ex As Exception

        End Try

    End Sub

    Private Sub tbCode_TextChanged(sender As Object, e As EventArgs) Handles tbCode_Code.TextChanged

        Try

            ' Consenti solo numeri nel campo tbCode_Code (se imposto a "codice" il metodo .Text dell'oggetto tbCode pone il cursore a zero e genera nuovamente l'evento di TextChanged

            Dim vTextOk As String = Regex.Replace(tbCode_Code.Text, "[^0-9]", "")

            ' Non-digits are stripped: "12a3" becomes "123". Setting Text raises this handler
            ' again with clean text, and that inner run does the length check. Exit Try then keeps
            ' this outer run from clicking a second time.
            If (tbCode_Code.Text <> vTextOk) Then
                tbCode_Code.Text = vTextOk
                tbCode_Code.SelectionStart = tbCode_Code.Text.Length
                ' The pass raised by setting Text has checked the code already.
                Exit Try
            End If

            ' Exactly six digits triggers activation at once. The button is enabled first because
            ' PerformClick does nothing on a disabled button.
            If (tbCode_Code.Text.Length = 6) Then

                btCode_ActivateLicense.Enabled = True
                btCode_ActivateLicense.PerformClick()

            End If

        Catch ex As Exception

        End Try

    End Sub

    Private Sub btCode_ActivateLicense_Click(sender As Object, e As EventArgs) Handles btCode_ActivateLicense.Click

        Try

            VerifyCodeAndActivate()

        Catch ex As Exception

        End Try

    End Sub

    Private Async Sub RequestRegistrationCode()

        ' The await lets the click handler return before the request starts, so the Async Sub runs
        ' after the current event.
        Await Task.Delay(100)

        Try

            pnContact.Enabled = False
            btContact_GetCode.Enabled = False

            ' pnContact and the button stay disabled after this, so the contact data cannot change
            ' while a code is pending.
            btContact_GetCode.Text = _License.Dictionary?.Get("Connecting to server...")

            Me.Cursor = Cursors.WaitCursor

            ' Trimming the trailing slash keeps the path from doubling: a base ending ".../files/"
            ' gives ".../files/action.php".
            Dim vUrl As String = $"{_License.AppInfo.ProductFiles().AbsoluteUri.TrimEnd("/"c)}/action.php"

            ' Timestamp is the current UTC time in ticks, written as a decimal string.
            Dim vParameters As New Dictionary(Of String, String) From {
                {"Action", "CODE_REQUEST"},
                {"AccessId", _License.AppInfo.Id.ToString},
                {"Timestamp", DateTime.UtcNow.Ticks.ToString},
                {"Email", _Contact.eMail?.Address},
                {"DeviceId", obj_License.GetMacAddress},
                {"Name", _Contact.Name},
                {"Organization", _Contact.Organization}
            }

            Dim vResponse As String = Nothing

            ' This post runs on the UI thread and is not wrapped in Task.Run, so the form does not
            ' respond until it returns.
            Dim vResult As lib_Remote.eDownloadResult = lib_Remote.PostRequest(Of String)(vUrl, vParameters, 10 * 1000, vResponse)

            Me.Cursor = Cursors.Default

            ' AndAlso keeps Trim from running when the request failed. Any reply other than
            ' CODE_SENT is handled as a failure.
            If (vResult = lib_Remote.eDownloadResult.Success AndAlso vResponse.Trim = "CODE_SENT") Then

                lbTop_Label.Text = _License.Dictionary.Get("Please check your inbox and enter the code below to activate your license.")

                btContact_GetCode.Enabled = False
                btContact_GetCode.Text = _License.Dictionary.Get("Code sent")

                pnCode.Enabled = True
                tbCode_Code.Focus()

            Else

                MessageBox.Show(_License.Dictionary.Get("Unable to process request."), _License.AppInfo.Organization, MessageBoxButtons.OK, MessageBoxIcon.Warning)

                ' Clicking Cancel sets DialogResult to Cancel, which closes a form shown as a
                ' dialog.
                btCancel.PerformClick()

            End If

        Catch ex As Exception

        End Try

        ' Repeated after the Try so that the cursor is also restored when an exception skips the
        ' reset above.
        Me.Cursor = Cursors.Default

    End Sub

    Private Async Sub VerifyCodeAndActivate()

        ' The await lets the TextChanged or click handler that triggered activation return first.
        Await Task.Delay(100)

        Try

            btCode_ActivateLicense.Enabled = False
            btCode_ActivateLicense.Text = _License.Dictionary.Get("Verifying code...")

            Me.Cursor = Cursors.WaitCursor

            Dim vUrl As String = $"{_License.AppInfo.ProductFiles().AbsoluteUri.TrimEnd("/"c)}/action.php"

            Dim vParameters As New Dictionary(Of String, String) From {
                {"Action", "CODE_CHECK"},
                {"AccessId", _License.AppInfo.Id.ToString},
                {"Timestamp", DateTime.UtcNow.Ticks.ToString},
                {"Email", _Contact.eMail?.Address},
                {"DeviceId", obj_License.GetMacAddress},
                {"Code", tbCode_Code.Text.Trim}
            }

            Dim vResponse As String = ""

            ' Here the post runs on a thread-pool task, and vResponse is read only after the await
            ' has finished.
            Dim vResult As lib_Remote.eDownloadResult = Await Task.Run(Of lib_Remote.eDownloadResult)(Function() lib_Remote.PostRequest(Of String)(vUrl, vParameters, 10 * 1000, vResponse))

            Me.Cursor = Cursors.Default

            If (vResult = lib_Remote.eDownloadResult.Success) Then

                Dim vResponseText As String = vResponse.Trim

                Select Case vResponseText
                    ' These three server replies all mean the code was rejected.
                    Case "CODE_NOT_FOUND", "CODE_EXPIRED", "INVALID_CODE"

                        MessageBox.Show(_License.Dictionary.Get("Invalid or expired code."), _License.AppInfo.Organization, MessageBoxButtons.OK, MessageBoxIcon.Warning)

                        btCancel.PerformClick()

                    Case Else

                        ' Any other reply longer than 50 characters is treated as a license and
                        ' handed to SaveServerLicense. A shorter reply, such as a 12-character
                        ' "SERVER_ERROR", counts as a failure.
                        If (vResponseText.Length > 50) Then

                            Dim vError As New List(Of String)

                            If (_License.SaveServerLicense(vResponseText, vError)) Then

                                ' This is the only place the dialog reports OK.
                                Me.DialogResult = DialogResult.OK
                                Me.Close()

                            Else

                                MessageBox.Show(_License.Dictionary.Get("Unable to generate the license."), _License.AppInfo.Organization, MessageBoxButtons.OK, MessageBoxIcon.Error)

                                btCancel.PerformClick()

                            End If

                        Else

                            MessageBox.Show(_License.Dictionary.Get("Unable to generate the license."), _License.AppInfo.Organization, MessageBoxButtons.OK, MessageBoxIcon.Error)

                            btCancel.PerformClick()

                        End If

                End Select

            Else

                MessageBox.Show(_License.Dictionary.Get("Unable to generate the license."), _License.AppInfo.Organization, MessageBoxButtons.OK, MessageBoxIcon.Error)

                ' A failed request closes the form directly, and the result stays Cancel as set in
                ' the constructor.
                Me.Close()

            End If

        Catch ex As Exception

        End Try

        ' Also runs when the Catch swallowed an exception, so the wait cursor never stays on.
        Me.Cursor = Cursors.Default

    End Sub

End Class
