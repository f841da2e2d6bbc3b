' Runs a license-agreement dialog: the constructor stores the app info, dictionary and agreement
' lines, localizes every caption through the dictionary and presets the result to Cancel. When the
' form is shown, the lines fill the text box and OK stays enabled only while the accept box is
' checked, so the caller gets OK only after acceptance.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.Windows.Forms

Public Class wf_UserAgreement

    Private _AppInfo As obj_AppInfo
    Private _Dictionary As obj_Dictionary
    Private _UserAgreement() As String

    Public Sub New(ivAppInfo As obj_AppInfo, ivDictionary As obj_Dictionary, ivUserAgreement() As String)

        ' This call is required by the designer.
        InitializeComponent()
        Me.SuspendLayout()
        Try
            ' Add any initialization after the InitializeComponent() call.
            _AppInfo = ivAppInfo
            _Dictionary = ivDictionary
            _UserAgreement = ivUserAgreement

            ' With no dictionary, the null-conditional call leaves each caption as Nothing instead
            ' of throwing.
            Me.Text = ivDictionary?.Get("User agreement")

            btCancel.Text = ivDictionary?.Get("Cancel")
            btOK.Text = ivDictionary?.Get("OK")

            lbTop_Header.Text = ivDictionary?.Get("End-User License Agreement")
            lbTop_Label.Text = ivDictionary?.Get("Please read the following license agreement carefully")
            cbAccept.Text = ivDictionary?.Get("I accept the terms in the license agreement")

            ' Preset so that any close other than OK reports Cancel.
            DialogResult = DialogResult.Cancel
        Catch ex As Exception
            ' The organization name serves as the message box caption; it is Nothing when no app
            ' info was given.
            MessageBox.Show(ex.Message + Environment.NewLine + ex.StackTrace,
                            _AppInfo?.Organization,
                            MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Me.Close()
        End Try
        Me.ResumeLayout()
    End Sub

    Private Sub Me_Load(sender As Object, e As EventArgs) Handles Me.Load

    End Sub

    Private Sub Me_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        Try
            Menu_ShowData()
        Catch ex As Exception

        End Try
    End Sub

    Private Sub Me_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing

    End Sub

    Private Sub btOK_Click(sender As Object, e As EventArgs) Handles btOK.Click
        ' Change the form result. This automatically closes the form
        DialogResult = DialogResult.OK
    End Sub

    Private Sub btCancel_Click(sender As Object, e As EventArgs) Handles btCancel.Click

    End Sub


#Region "show and check data"

    Private Sub Menu_ShowData()
        Try
            tbUserAgreement.Lines = Me._UserAgreement
        Catch ex As Exception

        End Try
        ' Runs even if loading the text failed, so OK still starts in step with the checkbox.
        Menu_CheckData()
    End Sub

    Private Sub Menu_CheckData()
        Try
            ' Called on show and on every checkbox change, keeping OK disabled until acceptance.
            btOK.Enabled = cbAccept.Checked
        Catch ex As Exception

        End Try
    End Sub

    Private Sub cbAccept_CheckedChanged(sender As Object, e As EventArgs) Handles cbAccept.CheckedChanged
        Menu_CheckData()
    End Sub


#End Region

End Class
