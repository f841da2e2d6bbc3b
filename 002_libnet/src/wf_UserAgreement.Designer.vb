<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class wf_UserAgreement
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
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

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.pnTop = New System.Windows.Forms.Panel()
        Me.lbTop_Label = New System.Windows.Forms.Label()
        Me.lbTop_Header = New System.Windows.Forms.Label()
        Me.tbUserAgreement = New System.Windows.Forms.TextBox()
        Me.cbAccept = New System.Windows.Forms.CheckBox()
        Me.btOK = New System.Windows.Forms.Button()
        Me.btCancel = New System.Windows.Forms.Button()
        Me.pnTop.SuspendLayout()
        Me.SuspendLayout()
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
        Me.lbTop_Label.TabIndex = 11
        Me.lbTop_Label.Text = "_Please read the following license agreement carefully"
        Me.lbTop_Label.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'lbTop_Header
        '
        Me.lbTop_Header.Font = New System.Drawing.Font("Segoe UI", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point)
        Me.lbTop_Header.Location = New System.Drawing.Point(10, 10)
        Me.lbTop_Header.Name = "lbTop_Header"
        Me.lbTop_Header.Size = New System.Drawing.Size(560, 20)
        Me.lbTop_Header.TabIndex = 10
        Me.lbTop_Header.Text = "_End-User License Agreement"
        Me.lbTop_Header.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'tbUserAgreement
        '
        Me.tbUserAgreement.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tbUserAgreement.Location = New System.Drawing.Point(15, 75)
        Me.tbUserAgreement.Multiline = True
        Me.tbUserAgreement.Name = "tbUserAgreement"
        Me.tbUserAgreement.ReadOnly = True
        Me.tbUserAgreement.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.tbUserAgreement.Size = New System.Drawing.Size(550, 214)
        Me.tbUserAgreement.TabIndex = 20
        '
        'cbAccept
        '
        Me.cbAccept.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cbAccept.Location = New System.Drawing.Point(15, 295)
        Me.cbAccept.Name = "cbAccept"
        Me.cbAccept.Size = New System.Drawing.Size(550, 20)
        Me.cbAccept.TabIndex = 30
        Me.cbAccept.Text = "_I accept the terms in the License Agreement"
        Me.cbAccept.UseVisualStyleBackColor = True
        '
        'btOK
        '
        Me.btOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btOK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.btOK.Enabled = False
        Me.btOK.Location = New System.Drawing.Point(455, 325)
        Me.btOK.Name = "btOK"
        Me.btOK.Size = New System.Drawing.Size(110, 25)
        Me.btOK.TabIndex = 501
        Me.btOK.Text = "_OK"
        Me.btOK.UseVisualStyleBackColor = True
        '
        'btCancel
        '
        Me.btCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.btCancel.Location = New System.Drawing.Point(340, 325)
        Me.btCancel.Name = "btCancel"
        Me.btCancel.Size = New System.Drawing.Size(110, 25)
        Me.btCancel.TabIndex = 500
        Me.btCancel.Text = "_Cancel"
        Me.btCancel.UseVisualStyleBackColor = True
        '
        'wf_UserAgreement
        '
        Me.AcceptButton = Me.btOK
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.CancelButton = Me.btCancel
        Me.ClientSize = New System.Drawing.Size(584, 361)
        Me.Controls.Add(Me.btCancel)
        Me.Controls.Add(Me.btOK)
        Me.Controls.Add(Me.cbAccept)
        Me.Controls.Add(Me.tbUserAgreement)
        Me.Controls.Add(Me.pnTop)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.SizableToolWindow
        Me.Name = "wf_UserAgreement"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "_User agreement"
        Me.pnTop.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents pnTop As Panel
    Friend WithEvents lbTop_Label As Label
    Friend WithEvents lbTop_Header As Label
    Friend WithEvents tbUserAgreement As TextBox
    Friend WithEvents cbAccept As CheckBox
    Friend WithEvents btOK As Button
    Friend WithEvents btCancel As Button
End Class
