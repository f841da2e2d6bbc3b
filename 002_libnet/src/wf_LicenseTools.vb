' A Windows form for viewing and editing one session license and the application info it belongs
' to, plus FTP login fields. The constructor fills the combo boxes from enum names, and Me_Shown
' builds an empty session license and calls Menu_ShowData to copy the license and app values into
' the controls. After that, every control edit raises an event that calls Menu_CheckData.
' Menu_CheckData parses the controls back into the shared _SessionLicense and _AppInfo objects,
' colours invalid labels red and rebuilds _FTP. The _IsUpdating flag ties these together: while it
' is True, change events that fire as controls are being filled are ignored.
Imports System.IO

Friend Class wf_LicenseTools

    Private _AppInfo As obj_AppInfo
    Private _Dictionary As obj_Dictionary
    Private _SessionLicense As obj_License
    Private _FTP As obj_FluentFTP
    ''' <summary>
    ''' Starts True so that change events raised while the constructor fills the controls skip
    ''' Menu_CheckData until the first Menu_ShowData call clears the flag.
    ''' </summary>
    Private _IsUpdating As Boolean = True

    ''' <summary>
    ''' A missing ivAppInfo throws inside the Try, so the catch shows the error with a null caption
    ''' (through ?.) and closes the form.
    ''' </summary>
    Friend Sub New(ivAppInfo As obj_AppInfo, ivDictionary As obj_Dictionary)
        MyBase.New()
        InitializeComponent()
        SuspendLayout()
        Try
            If ivAppInfo Is Nothing Then Throw New ArgumentException("ivAppInfo = Nothing")
            ' The form edits a new obj_AppInfo built from the argument, while the dictionary is
            ' stored as passed.
            _AppInfo = New obj_AppInfo(ivAppInfo)
            _Dictionary = ivDictionary
            Me.Text = "License tools"

            'State Info
            cbState_ValidationState.Items.Clear()
            ' Every validation state name is listed from index 0, so list positions line up with
            ' the enum's declared order.
            Dim statenames() As String = [Enum].GetNames(GetType(obj_License.eValidationState))
            For I = 0 To statenames.Length - 1
                cbState_ValidationState.Items.Add(statenames(I))
            Next
            ' Toolstrip icons are scaled to the size of PictureBox1, so resizing that picture box
            ' at design time resizes all of these icons.
            tsState_ValidationState.ImageScalingSize = PictureBox1.Size
            tsmiState_ValidationState_LocalPath.Image = My.Resources.flatastic1_folder_32
            tsmiState_ValidationState_RemotePath.Image = My.Resources.icon_internet_32
            tsState_Info.ImageScalingSize = PictureBox1.Size

            'License
            cbProperties_Type.Items.Clear()
            statenames = [Enum].GetNames(GetType(obj_LicenseProperties.eLicenseType))
            ' The loop starts at 1, so the first license type name is never offered in the combo
            ' box.
            For I = 1 To statenames.Length - 1
                cbProperties_Type.Items.Add(statenames(I))
            Next
            tbProperties_App.Text = _AppInfo.Name
            numProperties_MajorVersion.Minimum = 0
            numProperties_MajorVersion.Maximum = Integer.MaxValue
            numProperties_MajorVersion.DecimalPlaces = 0
            ' Both date pickers span Date_MinValue up to the largest date a DateTimePicker
            ' accepts.
            dtpProperties_LastUsageDate.MinDate = Date_MinValue
            dtpProperties_LastUsageDate.MaxDate = DateTimePicker.MaximumDateTime
            dtpProperties_ExpirationDate.MinDate = Date_MinValue
            dtpProperties_ExpirationDate.MaxDate = DateTimePicker.MaximumDateTime
            tsProperties_ExpirationDate.ImageScalingSize = PictureBox1.Size

            'App
            cbApp_Type.Items.Clear()
            statenames = [Enum].GetNames(GetType(obj_AppInfo.eAppType))
            ' As with the license type, the first app type name is skipped.
            For I = 1 To statenames.Length - 1
                cbApp_Type.Items.Add(statenames(I))
            Next
            tsApp_AppData.ImageScalingSize = PictureBox1.Size
            tsApp_RemoteFiles.ImageScalingSize = PictureBox1.Size

            'FTP
            tsFTP_Password.ImageScalingSize = PictureBox1.Size
        Catch ex As Exception
            MessageBox.Show(ex.Message & Environment.NewLine & ex.StackTrace, _AppInfo?.Organization, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Me.Close()
        End Try
        ResumeLayout()
    End Sub

    Private Sub Me_Load(sender As Object, e As EventArgs) Handles MyBase.Load
    End Sub

    Private Sub Me_Shown(sender As Object, e As EventArgs) Handles MyBase.Shown
        Try
            ' A fresh license with empty properties is built on every Shown event. Any exception
            ' here is swallowed, so the form stays open with its controls unfilled.
            _SessionLicense = New obj_License(True) With {.AppInfo = _AppInfo, .Dictionary = _Dictionary}
            _SessionLicense.Properties = New obj_LicenseProperties(True)
            Menu_ShowData()
        Catch ex As Exception
        End Try
    End Sub

    Private Sub Me_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
    End Sub


    ''' <summary>
    ''' Copies the session license and _AppInfo into the controls while _IsUpdating suppresses their
    ''' change handlers, then re-enables the menu and tabs and runs one full validation pass.
    ''' </summary>
    Private Sub Menu_ShowData()
        Try
            _IsUpdating = True

            'State
            Dim Index As Integer = cbState_ValidationState.FindString(_SessionLicense.ValidationState.ToString)
            If Index < 0 Then Index = 0
            cbState_ValidationState.SelectedIndex = Index

            'License
            Index = cbProperties_Type.FindString(_SessionLicense.Properties.Type.ToString)
            If Index < 0 Then Index = 0
            cbProperties_Type.SelectedIndex = Index
            tbProperties_App.Text = _SessionLicense.Properties.AppName
            numProperties_MajorVersion.Value = _SessionLicense.Properties.MajorVersion

            'App
            Index = cbApp_Type.FindString(_AppInfo.Type.ToString)
            If Index < 0 Then Index = 0
            cbApp_Type.SelectedIndex = Index
            tbApp_Id.Text = _AppInfo.Id.ToString
            tbApp_Name.Text = _AppInfo.Name
            numApp_MajorVersion.Value = _AppInfo.AppVersion.Major
            tbApp_AppData.Text = _AppInfo.AppData.FullName
            ' Displays the URI of the remote product files through its absolute form.
            tbApp_RemoteFiles.Text = _AppInfo.ProductFiles().AbsoluteUri
        Catch ex As Exception
            MessageBox.Show(ex.Message, _AppInfo.Organization, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End Try
        ' The flag is cleared and the UI is re-enabled even after a failure part-way through, so
        ' Menu_CheckData always runs on whatever was filled.
        _IsUpdating = False
        msMain.Enabled = True
        tcMain.Enabled = True
        Menu_CheckData()
    End Sub

    ''' <summary>
    ''' Validates every editable field, writes parsed values straight into
    ''' _SessionLicense.Properties and _AppInfo, and counts failures. Labels of failing fields turn
    ''' red and recover their system colour once fixed.
    ''' </summary>
    Private Sub Menu_CheckData()
        If _IsUpdating Then
            Exit Sub
        End If
        Dim Errors As Integer = 0
        Try
            ' Held True during the pass so that nested change events cannot re-enter this method.
            _IsUpdating = True
            'License
            If [Enum].TryParse(Of obj_LicenseProperties.eLicenseType)(cbProperties_Type.Text, True, _SessionLicense.Properties.Type) Then
                lbProperties_Type.ForeColor = SystemColors.ControlText
            Else
                lbProperties_Type.ForeColor = Color.Red
                Errors += 1
            End If
            ' The decimal Value of the numeric box is converted to the property's type on
            ' assignment.
            _SessionLicense.Properties.MajorVersion = numProperties_MajorVersion.Value
            _SessionLicense.Properties.AppName = tbProperties_App.Text
            If Not String.IsNullOrWhiteSpace(_SessionLicense.Properties.AppName) Then
                lbProperties_App.ForeColor = SystemColors.ControlText
            Else
                lbProperties_App.ForeColor = Color.Red
                Errors += 1
            End If

            'App
            If [Enum].TryParse(Of obj_AppInfo.eAppType)(cbApp_Type.Text, True, _AppInfo.Type) Then
                lbApp_Type.ForeColor = SystemColors.ControlText
            Else
                lbApp_Type.ForeColor = Color.Red
                Errors += 1
            End If
            If lib_Parse.GuidTryParse(tbApp_Id.Text, _AppInfo.Id) Then
                lbApp_Id.ForeColor = SystemColors.ControlText
            Else
                lbApp_Id.ForeColor = Color.Red
                Errors += 1
            End If
            _AppInfo.Name = tbApp_Name.Text
            If Not String.IsNullOrWhiteSpace(_AppInfo.Name) Then
                lbApp_Name.ForeColor = SystemColors.ControlText
            Else
                lbApp_Name.ForeColor = Color.Red
                Errors += 1
            End If
            ' Rebuilds the version from the edited major number and the existing minor, build and
            ' revision. Any "-1" part is stripped. Example: major 3 with AppVersion 1.2 (build and
            ' revision -1) gives "3.2.-1.-1", which becomes "3.2".
            Dim VersionText As String = $"{numApp_MajorVersion.Value}.{_AppInfo.AppVersion.Minor}.{_AppInfo.AppVersion.Build}.{_AppInfo.AppVersion.Revision}".Replace(".-1", "")
            If lib_Parse.VersionTryParse(VersionText, _AppInfo.AppVersion) Then
                lbApp_MajorVersion.ForeColor = SystemColors.ControlText
            Else
                lbApp_MajorVersion.ForeColor = Color.Red
                Errors += 1
            End If
            If lib_Parse.DirectoryInfoTryParse(tbApp_AppData.Text, _AppInfo.AppData) Then
                lbApp_AppData.ForeColor = SystemColors.ControlText
            Else
                lbApp_AppData.ForeColor = Color.Red
                Errors += 1
            End If
            If lib_Parse.UriTryParse(tbApp_RemoteFiles.Text, _AppInfo.ProductFiles()) Then
                lbApp_RemoteFiles.ForeColor = SystemColors.ControlText
            Else
                lbApp_RemoteFiles.ForeColor = Color.Red
                Errors += 1
            End If

            'FTP
            If Not String.IsNullOrWhiteSpace(tbFTP_HostName.Text) Then
                lbFTP_HostName.ForeColor = SystemColors.ControlText
            Else
                lbFTP_HostName.ForeColor = Color.Red
                Errors += 1
            End If
            If Not String.IsNullOrWhiteSpace(tbFTP_User.Text) Then
                lbFTP_User.ForeColor = SystemColors.ControlText
            Else
                lbFTP_User.ForeColor = Color.Red
                Errors += 1
            End If
            ' A client is created only when every check above passed. Any error anywhere,
            ' including license fields, leaves _FTP as Nothing.
            If Errors.Equals(0) Then
                _FTP = New obj_FluentFTP(tbFTP_HostName.Text, tbFTP_User.Text, tbFTP_Password.Text)
            Else
                _FTP = Nothing
            End If

            'State info
            tsmiState_Info_Update.Enabled = _SessionLicense.Properties.IsValid AndAlso _SessionLicense.AppInfo.IsValid
        Catch ex As Exception
            MessageBox.Show(ex.Message, _AppInfo.Organization, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Errors += 1
        End Try
        _IsUpdating = False
    End Sub

    ''' <summary>
    ''' Returns Nothing on success or an error message. The caller treats any non-blank result as a
    ''' failure.
    ''' </summary>
    Private Function DecodeFile(ivFilePath As String) As String
        Try
            Dim FileError As String = Nothing
            Dim EncodedText As String = lib_FileIO.ReadTextFile(ivFilePath, FileError)
            ' A read error reported through FileError is turned into an exception, so its text
            ' becomes the return value.
            If Not String.IsNullOrWhiteSpace(FileError) Then Throw New Exception(FileError)
            Return DecodeText(EncodedText)
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

    Private Function DecodeText(ivEncodedText As String) As String
        Try
            Dim ReturnError As String = Nothing
            ' Decoding uses the session license, so _SessionLicense must exist before this is
            ' called.
            Dim DecodedText As String = _SessionLicense.TryDecode(ivEncodedText, ReturnError)
            If Not String.IsNullOrWhiteSpace(ReturnError) Then Throw New Exception(ReturnError)
            ' The ".txt" suffix is appended to the temp name so the shell opens the decoded text
            ' with the default text viewer.
            Dim FileInfo As New IO.FileInfo(IO.Path.GetTempFileName & ".txt")
            ReturnError = lib_FileIO.WriteTextFile(DecodedText, FileInfo)
            If Not String.IsNullOrWhiteSpace(ReturnError) Then Throw New Exception(ReturnError)
            ' UseShellExecute is required to open a document path rather than run an executable.
            Process.Start(New ProcessStartInfo(FileInfo.FullName) With {.UseShellExecute = True})
            Return Nothing
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function
#Region "Menu"
    Private Sub msFile_Click(sender As Object, e As EventArgs) Handles msFile.Click
    End Sub

    Private Sub msFile_DropDownOpening(sender As Object, e As EventArgs) Handles msFile.DropDownOpening
        Try
            ' Save is offered exactly when the session's Update command is enabled.
            msFile_Save.Enabled = tsmiState_Info_Update.Enabled
        Catch ex As Exception
        End Try
    End Sub


    Private Sub msFile_Load_Click(sender As Object, e As EventArgs) Handles msFile_Load.Click
    End Sub

    Private Sub msFile_Load_AppData_Click(sender As Object, e As EventArgs) Handles msFile_Load_AppData.Click
        Try
            ' Replaces the session license with a new one bound to the edited _AppInfo.
            ' UpdateState then determines its state before the controls are refreshed.
            _SessionLicense = New obj_License(True) With {.AppInfo = _AppInfo, .Dictionary = _Dictionary}
            _SessionLicense.UpdateState()
            Menu_ShowData()
        Catch ex As Exception
            MessageBox.Show(ex.Message & Environment.NewLine & ex.StackTrace, _AppInfo?.Organization, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End Try
    End Sub

    Private Sub msFile_Load_RemoteServer_Click(sender As Object, e As EventArgs) Handles msFile_Load_RemoteServer.Click
        Try
            System.Diagnostics.Debugger.Break()
        Catch ex As Exception
            MessageBox.Show(ex.Message & Environment.NewLine & ex.StackTrace, _AppInfo?.Organization, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End Try
    End Sub

    Private Sub msFile_Save_Click(sender As Object, e As EventArgs) Handles msFile_Save.Click
    End Sub

    Private Sub msFile_Save_AppData_Click(sender As Object, e As EventArgs) Handles msFile_Save_AppData.Click
    End Sub

    Private Sub msFile_Save_RemoteServer_Click(sender As Object, e As EventArgs) Handles msFile_Save_RemoteServer.Click
        ' FileInfo starts as Nothing, so the If block below is skipped.
        Dim FileInfo As FileInfo = Nothing
        If FileInfo IsNot Nothing Then
            FileInfo = New FileInfo(FileInfo.FullName)
            If FileInfo.Exists Then FileInfo.Delete()
        End If
    End Sub

    Private Sub msFile_Delete_Click(sender As Object, e As EventArgs) Handles msFile_Delete.Click
    End Sub

    Private Sub msFile_Delete_SystemDrive_Click(sender As Object, e As EventArgs) Handles msFile_Delete_AppData.Click
    End Sub

    Private Sub msFile_Delete_RemoteServer_Click(sender As Object, e As EventArgs) Handles msFile_Delete_RemoteServer.Click
    End Sub


    Private Sub msMainTools_Cryptography_Encode_Click(sender As Object, e As EventArgs) Handles msMainTools_Cryptography_Encode.Click
    End Sub

    Private Sub msMainTools_Cryptography_Decode_Click(sender As Object, e As EventArgs) Handles msMainTools_Cryptography_Decode.Click
        Dim openFileDialog As OpenFileDialog = Nothing
        Try
            ' The trailing "|" joins the two filters, giving "*.lic" as the default and "all
            ' files" as the second choice.
            Dim textFilter As String = "License files (*.lic)|*.lic|"
            Dim allFilter As String = "All files (*.*)|*.*"

            openFileDialog = New OpenFileDialog
            openFileDialog.Title = "Open"
            openFileDialog.Multiselect = False
            openFileDialog.Filter = textFilter & allFilter

            If openFileDialog.ShowDialog() = DialogResult.OK Then
                Dim ReturnError As String = DecodeFile(openFileDialog.FileName)
                ' Decode errors are rethrown so the catch shows them together with a stack trace.
                If Not String.IsNullOrWhiteSpace(ReturnError) Then Throw New Exception(ReturnError)
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message & Environment.NewLine & ex.StackTrace, _AppInfo?.Organization, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End Try
        ' Dispose runs after the Try, so it happens whether or not the dialog or the decode
        ' failed.
        openFileDialog?.Dispose()
    End Sub

    Private Sub msMainTools_SystemHardware_Click(sender As Object, e As EventArgs) Handles msMainTools_Hardware.Click
    End Sub

#End Region

#Region "state"
    Private Sub cbState_LicenseLocation_SelectedIndexChanged(sender As Object, e As EventArgs)
        Menu_CheckData()
    End Sub

    Private Sub tsmiLicenseLocation_LocalPath_Click(sender As Object, e As EventArgs) Handles tsmiState_ValidationState_LocalPath.Click
    End Sub

    Private Sub tsmiLicenseLocation_RemotePath_Click(sender As Object, e As EventArgs) Handles tsmiState_ValidationState_RemotePath.Click
    End Sub

    Private Sub cbState_ValidationState_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cbState_ValidationState.SelectedIndexChanged
    End Sub

    Private Sub tbState_Info_TextChanged(sender As Object, e As EventArgs) Handles tbState_Info.TextChanged
    End Sub

    ''' <summary>
    ''' Refreshes the state tab from the session license: it clears the info and log boxes,
    ''' reselects the current validation state and shows UserInfo.
    ''' </summary>
    Private Sub tsmiState_Info_Update_Click(sender As Object, e As EventArgs) Handles tsmiState_Info_Update.Click
        Try
            tbState_Info.Text = ""
            tbLicenseLog.Lines = Nothing
            Dim LicenseLogList As New Generic.List(Of String)

            ' Uses the same prefix lookup and fallback to index 0 as Menu_ShowData.
            Dim Index As Integer = cbState_ValidationState.FindString(_SessionLicense.ValidationState.ToString)
            If Index < 0 Then Index = 0
            cbState_ValidationState.SelectedIndex = Index
            tbState_Info.Text = _SessionLicense.UserInfo
            ' The log box receives the contents of LicenseLogList, which is filled by nothing
            ' above.
            tbLicenseLog.Lines = LicenseLogList.ToArray()
        Catch
        End Try
    End Sub

#End Region

#Region "_SessionLicense"

    ''' <summary>
    ''' Each license field edit re-runs the whole validation pass.
    ''' </summary>
    Private Sub ComboBox_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cbProperties_Type.SelectedIndexChanged
        Menu_CheckData()
    End Sub
    Private Sub NumericUpDown_ValueChanged(sender As Object, e As EventArgs) Handles numProperties_MajorVersion.ValueChanged
        Menu_CheckData()
    End Sub
    ''' <summary>
    ''' The organization and hardware text boxes also trigger validation, although Menu_CheckData
    ''' reads none of them.
    ''' </summary>
    Private Sub TextBox_TextChanged(sender As Object, e As EventArgs) Handles tbProperties_App.TextChanged, tbProperties_Organization.TextChanged, tbProperties_Processor.TextChanged, tbProperties_Memory.TextChanged, tbProperties_Motherboard.TextChanged
        Menu_CheckData()
    End Sub


    Private Sub DateTimePicker_ValueChanged(sender As Object, e As EventArgs) Handles dtpProperties_LastUsageDate.ValueChanged, dtpProperties_ExpirationDate.ValueChanged
        Menu_CheckData()
    End Sub

    Private Sub tsddbProperties_ExpirationDate_Click(sender As Object, e As EventArgs) Handles tsddbProperties_ExpirationDate.Click
    End Sub
    Private Sub tsddbProperties_ExpirationDate_30Days_Click(sender As Object, e As EventArgs) Handles tsddbProperties_ExpirationDate_30Days.Click
        ' Setting Value raises ValueChanged, which re-runs validation. Example: a UTC time of noon
        ' on day D plus 30 days gives noon on day D+30.
        dtpProperties_ExpirationDate.Value = Now.ToUniversalTime.AddDays(30)
    End Sub
    Private Sub tsddbProperties_ExpirationDate_90Days_Click(sender As Object, e As EventArgs) Handles tsddbProperties_ExpirationDate_90Days.Click
        dtpProperties_ExpirationDate.Value = Now.ToUniversalTime.AddDays(90)
    End Sub
    Private Sub tsddbProperties_ExpirationDate_365Days_Click(sender As Object, e As EventArgs) Handles tsddbProperties_ExpirationDate_365Days.Click
        dtpProperties_ExpirationDate.Value = Now.ToUniversalTime.AddDays(365)
    End Sub


    Private Sub tsmiProperties_Expiration_Click(sender As Object, e As EventArgs)
    End Sub

#End Region

#Region "_AppInfo"

    Private Sub App_ComboBox_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cbApp_Type.SelectedIndexChanged
        Menu_CheckData()
    End Sub

    ''' <summary>
    ''' Edits to the app fields re-parse into _AppInfo on each keystroke, so a half-typed Guid or
    ''' path turns its label red until it parses.
    ''' </summary>
    Private Sub App_TextBox_TextChanged(sender As Object, e As EventArgs) Handles tbApp_Id.TextChanged, tbApp_Name.TextChanged, tbApp_AppData.TextChanged, tbApp_RemoteFiles.TextChanged
        Menu_CheckData()
    End Sub

    Private Sub App_Numeric_ValueChanged(sender As Object, e As EventArgs) Handles numApp_MajorVersion.ValueChanged
        Menu_CheckData()
    End Sub

    Private Sub tsmiApp_AppData_Browse_Click(sender As Object, e As EventArgs) Handles tsmiApp_AppData_Browse.Click
    End Sub

    Private Sub tsmiApp_RemoteFiles_Browse_Click(sender As Object, e As EventArgs) Handles tsmiApp_RemoteFiles_Browse.Click
    End Sub

#End Region

#Region "FTP"

    ''' <summary>
    ''' Any change to the host, user or password runs a validation pass, which rebuilds or clears
    ''' _FTP.
    ''' </summary>
    Private Sub tbFTP_HostName_TextChanged(sender As Object, e As EventArgs) Handles tbFTP_User.TextChanged, tbFTP_HostName.TextChanged, tbFTP_Password.TextChanged
        Menu_CheckData()
    End Sub

    Private Sub tsmiFTP_Password_Show_Show_Click(sender As Object, e As EventArgs) Handles tsmiFTP_Password_Show.Click
    End Sub
    Private Sub tsmiFTP_Password_Show_MouseHover(sender As Object, e As EventArgs) Handles tsmiFTP_Password_Show.MouseHover
        ' Clearing the mask character shows the password while the pointer is over the item.
        ' MouseLeave restores the "*" mask.
        tbFTP_Password.PasswordChar = ""
    End Sub
    Private Sub tsmiFTP_Password_Show_MouseLeave(sender As Object, e As EventArgs) Handles tsmiFTP_Password_Show.MouseLeave
        tbFTP_Password.PasswordChar = "*"
    End Sub

    Private Sub tsTP_Password_Ping_Click(sender As Object, e As EventArgs) Handles tsmiFTP_Password_Ping.Click
    End Sub

#End Region


End Class
