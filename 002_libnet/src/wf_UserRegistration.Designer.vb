<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class wf_UserRegistration
    Inherits System.Windows.Forms.Form

    'Form esegue l'override del metodo Dispose per pulire l'elenco dei componenti.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Richiesto da Progettazione Windows Form
    Private components As System.ComponentModel.IContainer

    'NOTA: la procedura che segue è richiesta da Progettazione Windows Form
    'Può essere modificata in Progettazione Windows Form.  
    'Non modificarla nell'editor del codice.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.pnTop = New System.Windows.Forms.Panel()
        Me.lbTop_Label = New System.Windows.Forms.Label()
        Me.lbTop_Header = New System.Windows.Forms.Label()
        Me.btOK = New System.Windows.Forms.Button()
        Me.pnContact = New System.Windows.Forms.Panel()
        Me.tbContact_Email = New System.Windows.Forms.TextBox()
        Me.lbContact_Email = New System.Windows.Forms.Label()
        Me.tbContact_Organization = New System.Windows.Forms.TextBox()
        Me.lbContact_Organization = New System.Windows.Forms.Label()
        Me.tbContact_Name = New System.Windows.Forms.TextBox()
        Me.lbContact_Name = New System.Windows.Forms.Label()
        Me.btContact_GetCode = New System.Windows.Forms.Button()
        Me.pnCode = New System.Windows.Forms.Panel()
        Me.tbCode_Code = New System.Windows.Forms.TextBox()
        Me.lvCode_Code = New System.Windows.Forms.Label()
        Me.btCancel = New System.Windows.Forms.Button()
        Me.Tip = New System.Windows.Forms.ToolTip(Me.components)
        Me.btCode_ActivateLicense = New System.Windows.Forms.Button()
        Me.pnTop.SuspendLayout
        Me.pnContact.SuspendLayout
        Me.pnCode.SuspendLayout
        Me.SuspendLayout
        '
        'pnTop
        '
        Me.pnTop.BackColor = System.Drawing.Color.White
        Me.pnTop.Controls.Add(Me.lbTop_Label)
        Me.pnTop.Controls.Add(Me.lbTop_Header)
        Me.pnTop.Dock = System.Windows.Forms.DockStyle.Top
        Me.pnTop.Location = New System.Drawing.Point(0, 0)
        Me.pnTop.Name = "pnTop"
        Me.pnTop.Size = New System.Drawing.Size(584, 65)
        Me.pnTop.TabIndex = 100
        '
        'lbTop_Label
        '
        Me.lbTop_Label.Location = New System.Drawing.Point(20, 35)
        Me.lbTop_Label.Name = "lbTop_Label"
        Me.lbTop_Label.Size = New System.Drawing.Size(550, 20)
        Me.lbTop_Label.TabIndex = 20
        Me.lbTop_Label.Text = "_Please fill the data below to generate the license."
        Me.lbTop_Label.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lbTop_Header
        '
        Me.lbTop_Header.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point)
        Me.lbTop_Header.Location = New System.Drawing.Point(10, 10)
        Me.lbTop_Header.Name = "lbTop_Header"
        Me.lbTop_Header.Size = New System.Drawing.Size(560, 20)
        Me.lbTop_Header.TabIndex = 10
        Me.lbTop_Header.Text = "_End-User Registration"
        Me.lbTop_Header.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'btOK
        '
        Me.btOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles)
        Me.btOK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.btOK.Enabled = false
        Me.btOK.Location = New System.Drawing.Point(455, 325)
        Me.btOK.Name = "btOK"
        Me.btOK.Size = New System.Drawing.Size(110, 25)
        Me.btOK.TabIndex = 501
        Me.btOK.Text = "_OK"
        Me.btOK.UseVisualStyleBackColor = true
        '
        'pnContact
        '
        Me.pnContact.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles)
        Me.pnContact.Controls.Add(Me.tbContact_Email)
        Me.pnContact.Controls.Add(Me.lbContact_Email)
        Me.pnContact.Controls.Add(Me.tbContact_Organization)
        Me.pnContact.Controls.Add(Me.lbContact_Organization)
        Me.pnContact.Controls.Add(Me.tbContact_Name)
        Me.pnContact.Controls.Add(Me.lbContact_Name)
        Me.pnContact.Location = New System.Drawing.Point(15, 75)
        Me.pnContact.Name = "pnContact"
        Me.pnContact.Size = New System.Drawing.Size(550, 75)
        Me.pnContact.TabIndex = 100
        '
        'tbContact_Email
        '
        Me.tbContact_Email.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles)
        Me.tbContact_Email.Location = New System.Drawing.Point(160, 50)
        Me.tbContact_Email.MaxLength = 31
        Me.tbContact_Email.Name = "tbContact_Email"
        Me.tbContact_Email.Size = New System.Drawing.Size(380, 23)
        Me.tbContact_Email.TabIndex = 31
        '
        'lbContact_Email
        '
        Me.lbContact_Email.Location = New System.Drawing.Point(5, 50)
        Me.lbContact_Email.Name = "lbContact_Email"
        Me.lbContact_Email.Size = New System.Drawing.Size(150, 20)
        Me.lbContact_Email.TabIndex = 30
        Me.lbContact_Email.Text = "_e-mail"
        Me.lbContact_Email.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'tbContact_Organization
        '
        Me.tbContact_Organization.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles)
        Me.tbContact_Organization.Location = New System.Drawing.Point(160, 25)
        Me.tbContact_Organization.MaxLength = 122
        Me.tbContact_Organization.Name = "tbContact_Organization"
        Me.tbContact_Organization.Size = New System.Drawing.Size(380, 23)
        Me.tbContact_Organization.TabIndex = 21
        '
        'lbContact_Organization
        '
        Me.lbContact_Organization.Location = New System.Drawing.Point(5, 25)
        Me.lbContact_Organization.Name = "lbContact_Organization"
        Me.lbContact_Organization.Size = New System.Drawing.Size(150, 20)
        Me.lbContact_Organization.TabIndex = 20
        Me.lbContact_Organization.Text = "_Organization"
        Me.lbContact_Organization.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'tbContact_Name
        '
        Me.tbContact_Name.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles)
        Me.tbContact_Name.Location = New System.Drawing.Point(160, 0)
        Me.tbContact_Name.MaxLength = 62
        Me.tbContact_Name.Name = "tbContact_Name"
        Me.tbContact_Name.Size = New System.Drawing.Size(380, 23)
        Me.tbContact_Name.TabIndex = 11
        '
        'lbContact_Name
        '
        Me.lbContact_Name.Location = New System.Drawing.Point(5, 0)
        Me.lbContact_Name.Name = "lbContact_Name"
        Me.lbContact_Name.Size = New System.Drawing.Size(150, 20)
        Me.lbContact_Name.TabIndex = 10
        Me.lbContact_Name.Text = "_Name"
        Me.lbContact_Name.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'btContact_GetCode
        '
        Me.btContact_GetCode.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles)
        Me.btContact_GetCode.Enabled = false
        Me.btContact_GetCode.Location = New System.Drawing.Point(340, 155)
        Me.btContact_GetCode.Name = "btContact_GetCode"
        Me.btContact_GetCode.Size = New System.Drawing.Size(215, 25)
        Me.btContact_GetCode.TabIndex = 150
        Me.btContact_GetCode.Text = "_Get code"
        Me.btContact_GetCode.UseVisualStyleBackColor = true
        '
        'pnCode
        '
        Me.pnCode.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles)
        Me.pnCode.Controls.Add(Me.tbCode_Code)
        Me.pnCode.Controls.Add(Me.lvCode_Code)
        Me.pnCode.Enabled = false
        Me.pnCode.Location = New System.Drawing.Point(15, 185)
        Me.pnCode.Name = "pnCode"
        Me.pnCode.Size = New System.Drawing.Size(550, 25)
        Me.pnCode.TabIndex = 200
        '
        'tbCode_Code
        '
        Me.tbCode_Code.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles)
        Me.tbCode_Code.Location = New System.Drawing.Point(160, 0)
        Me.tbCode_Code.MaxLength = 62
        Me.tbCode_Code.Name = "tbCode_Code"
        Me.tbCode_Code.Size = New System.Drawing.Size(380, 23)
        Me.tbCode_Code.TabIndex = 320
        '
        'lvCode_Code
        '
        Me.lvCode_Code.Location = New System.Drawing.Point(5, 0)
        Me.lvCode_Code.Name = "lvCode_Code"
        Me.lvCode_Code.Size = New System.Drawing.Size(150, 20)
        Me.lvCode_Code.TabIndex = 310
        Me.lvCode_Code.Text = "_Code"
        Me.lvCode_Code.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'btCancel
        '
        Me.btCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles)
        Me.btCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btCancel.Location = New System.Drawing.Point(340, 325)
        Me.btCancel.Name = "btCancel"
        Me.btCancel.Size = New System.Drawing.Size(110, 25)
        Me.btCancel.TabIndex = 500
        Me.btCancel.Text = "_Cancel"
        Me.btCancel.UseVisualStyleBackColor = true
        '
        'btCode_ActivateLicense
        '
        Me.btCode_ActivateLicense.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right),System.Windows.Forms.AnchorStyles)
        Me.btCode_ActivateLicense.Enabled = false
        Me.btCode_ActivateLicense.Location = New System.Drawing.Point(340, 215)
        Me.btCode_ActivateLicense.Name = "btCode_ActivateLicense"
        Me.btCode_ActivateLicense.Size = New System.Drawing.Size(215, 25)
        Me.btCode_ActivateLicense.TabIndex = 250
        Me.btCode_ActivateLicense.Text = "_Activate license"
        Me.btCode_ActivateLicense.UseVisualStyleBackColor = true
        '
        'wf_UserRegistration
        '
        Me.AcceptButton = Me.btOK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7!, 15!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.btCancel
        Me.ClientSize = New System.Drawing.Size(584, 361)
        Me.Controls.Add(Me.btCode_ActivateLicense)
        Me.Controls.Add(Me.pnCode)
        Me.Controls.Add(Me.btContact_GetCode)
        Me.Controls.Add(Me.pnContact)
        Me.Controls.Add(Me.btCancel)
        Me.Controls.Add(Me.btOK)
        Me.Controls.Add(Me.pnTop)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.SizableToolWindow
        Me.Name = "wf_UserRegistration"
        Me.ShowIcon = false
        Me.ShowInTaskbar = false
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "_User registration"
        Me.pnTop.ResumeLayout(false)
        Me.pnContact.ResumeLayout(false)
        Me.pnContact.PerformLayout
        Me.pnCode.ResumeLayout(false)
        Me.pnCode.PerformLayout
        Me.ResumeLayout(false)

End Sub

    Friend WithEvents pnTop As Panel
    Friend WithEvents lbTop_Label As Label
    Friend WithEvents lbTop_Header As Label
    Friend WithEvents btOK As Button
    Friend WithEvents pnContact As Panel
    Friend WithEvents tbContact_Email As TextBox
    Friend WithEvents lbContact_Email As Label
    Friend WithEvents tbContact_Organization As TextBox
    Friend WithEvents lbContact_Organization As Label
    Friend WithEvents tbContact_Name As TextBox
    Friend WithEvents lbContact_Name As Label
    Friend WithEvents btContact_GetCode As Button
    Friend WithEvents pnCode As Panel
    Friend WithEvents tbCode_Code As TextBox
    Friend WithEvents lvCode_Code As Label
    Friend WithEvents btCancel As Button
    Friend WithEvents Tip As ToolTip
    Friend WithEvents btCode_ActivateLicense As Button
End Class
