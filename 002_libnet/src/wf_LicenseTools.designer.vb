<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class wf_LicenseTools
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
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(wf_LicenseTools))
        Me.ToolStripContainer1 = New System.Windows.Forms.ToolStripContainer()
        Me.tcMain = New System.Windows.Forms.TabControl()
        Me.tpLicense = New System.Windows.Forms.TabPage()
        Me.gbProperties = New System.Windows.Forms.GroupBox()
        Me.lbProperties_Memory = New System.Windows.Forms.Label()
        Me.tbProperties_Memory = New System.Windows.Forms.TextBox()
        Me.lbProperties_Processor = New System.Windows.Forms.Label()
        Me.tbProperties_Processor = New System.Windows.Forms.TextBox()
        Me.lbProperties_Motherboard = New System.Windows.Forms.Label()
        Me.tbProperties_Motherboard = New System.Windows.Forms.TextBox()
        Me.pnProperties_LastUsageDate = New System.Windows.Forms.Panel()
        Me.dtpProperties_LastUsageDate = New System.Windows.Forms.DateTimePicker()
        Me.lbProperties_LastUsageDate = New System.Windows.Forms.Label()
        Me.pnProperties_ExpirationDate = New System.Windows.Forms.Panel()
        Me.tsProperties_ExpirationDate = New System.Windows.Forms.ToolStrip()
        Me.tsddbProperties_ExpirationDate = New System.Windows.Forms.ToolStripDropDownButton()
        Me.tsddbProperties_ExpirationDate_30Days = New System.Windows.Forms.ToolStripMenuItem()
        Me.tsddbProperties_ExpirationDate_90Days = New System.Windows.Forms.ToolStripMenuItem()
        Me.tsddbProperties_ExpirationDate_365Days = New System.Windows.Forms.ToolStripMenuItem()
        Me.lbProperties_ExpirationDateInfo = New System.Windows.Forms.Label()
        Me.dtpProperties_ExpirationDate = New System.Windows.Forms.DateTimePicker()
        Me.lbProperties_ExpirationDate = New System.Windows.Forms.Label()
        Me.cbProperties_Type = New System.Windows.Forms.ComboBox()
        Me.lbProperties_App = New System.Windows.Forms.Label()
        Me.tbProperties_App = New System.Windows.Forms.TextBox()
        Me.lbProperties_Type = New System.Windows.Forms.Label()
        Me.lbProperties_Organization = New System.Windows.Forms.Label()
        Me.tbProperties_Organization = New System.Windows.Forms.TextBox()
        Me.numProperties_MajorVersion = New System.Windows.Forms.NumericUpDown()
        Me.lbProperties_MajorVersion = New System.Windows.Forms.Label()
        Me.gbState = New System.Windows.Forms.GroupBox()
        Me.tsState_Info = New System.Windows.Forms.ToolStrip()
        Me.tsmiState_Info_Update = New System.Windows.Forms.ToolStripButton()
        Me.tbState_Info = New System.Windows.Forms.TextBox()
        Me.lbState_Info = New System.Windows.Forms.Label()
        Me.tsState_ValidationState = New System.Windows.Forms.ToolStrip()
        Me.tsmiState_ValidationState_LocalPath = New System.Windows.Forms.ToolStripButton()
        Me.tsmiState_ValidationState_RemotePath = New System.Windows.Forms.ToolStripButton()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        Me.lbState_ValidationState = New System.Windows.Forms.Label()
        Me.cbState_ValidationState = New System.Windows.Forms.ComboBox()
        Me.tpMisc = New System.Windows.Forms.TabPage()
        Me.gbFTP = New System.Windows.Forms.GroupBox()
        Me.tsFTP_Password = New System.Windows.Forms.ToolStrip()
        Me.tsmiFTP_Password_Show = New System.Windows.Forms.ToolStripButton()
        Me.tsmiFTP_Password_Ping = New System.Windows.Forms.ToolStripButton()
        Me.tbFTP_Password = New System.Windows.Forms.TextBox()
        Me.lbFTP_Password = New System.Windows.Forms.Label()
        Me.tbFTP_User = New System.Windows.Forms.TextBox()
        Me.lbFTP_User = New System.Windows.Forms.Label()
        Me.tbFTP_HostName = New System.Windows.Forms.TextBox()
        Me.lbFTP_HostName = New System.Windows.Forms.Label()
        Me.gbApp = New System.Windows.Forms.GroupBox()
        Me.tsApp_RemoteFiles = New System.Windows.Forms.ToolStrip()
        Me.tsmiApp_RemoteFiles_Browse = New System.Windows.Forms.ToolStripButton()
        Me.tsApp_AppData = New System.Windows.Forms.ToolStrip()
        Me.tsmiApp_AppData_Browse = New System.Windows.Forms.ToolStripButton()
        Me.tbApp_RemoteFiles = New System.Windows.Forms.TextBox()
        Me.lbApp_RemoteFiles = New System.Windows.Forms.Label()
        Me.tbApp_AppData = New System.Windows.Forms.TextBox()
        Me.lbApp_AppData = New System.Windows.Forms.Label()
        Me.numApp_MajorVersion = New System.Windows.Forms.NumericUpDown()
        Me.lbApp_MajorVersion = New System.Windows.Forms.Label()
        Me.tbApp_Name = New System.Windows.Forms.TextBox()
        Me.lbApp_Name = New System.Windows.Forms.Label()
        Me.tbApp_Id = New System.Windows.Forms.TextBox()
        Me.cbApp_Type = New System.Windows.Forms.ComboBox()
        Me.lbApp_Type = New System.Windows.Forms.Label()
        Me.lbApp_Id = New System.Windows.Forms.Label()
        Me.tpLog = New System.Windows.Forms.TabPage()
        Me.tbLicenseLog = New System.Windows.Forms.TextBox()
        Me.msMain = New System.Windows.Forms.MenuStrip()
        Me.msFile = New System.Windows.Forms.ToolStripMenuItem()
        Me.msFile_Load = New System.Windows.Forms.ToolStripMenuItem()
        Me.msFile_Load_AppData = New System.Windows.Forms.ToolStripMenuItem()
        Me.msFile_Load_RemoteServer = New System.Windows.Forms.ToolStripMenuItem()
        Me.msFile_Save = New System.Windows.Forms.ToolStripMenuItem()
        Me.msFile_Save_AppData = New System.Windows.Forms.ToolStripMenuItem()
        Me.msFile_Save_RemoteServer = New System.Windows.Forms.ToolStripMenuItem()
        Me.msFile_Delete = New System.Windows.Forms.ToolStripMenuItem()
        Me.msFile_Delete_AppData = New System.Windows.Forms.ToolStripMenuItem()
        Me.msFile_Delete_RemoteServer = New System.Windows.Forms.ToolStripMenuItem()
        Me.msMainTools = New System.Windows.Forms.ToolStripMenuItem()
        Me.msMainTools_Cryptography = New System.Windows.Forms.ToolStripMenuItem()
        Me.msMainTools_Cryptography_Encode = New System.Windows.Forms.ToolStripMenuItem()
        Me.msMainTools_Cryptography_Decode = New System.Windows.Forms.ToolStripMenuItem()
        Me.msMainTools_Hardware = New System.Windows.Forms.ToolStripMenuItem()
        Me.msMainTools_Hardware_Import = New System.Windows.Forms.ToolStripMenuItem()
        Me.msMainTools_Hardware_Export = New System.Windows.Forms.ToolStripMenuItem()
        Me.ToolTip = New System.Windows.Forms.ToolTip(Me.components)
        Me.tUpdateMenu = New System.Windows.Forms.Timer(Me.components)
        Me.ToolStripContainer1.ContentPanel.SuspendLayout()
        Me.ToolStripContainer1.TopToolStripPanel.SuspendLayout()
        Me.ToolStripContainer1.SuspendLayout()
        Me.tcMain.SuspendLayout()
        Me.tpLicense.SuspendLayout()
        Me.gbProperties.SuspendLayout()
        Me.pnProperties_LastUsageDate.SuspendLayout()
        Me.pnProperties_ExpirationDate.SuspendLayout()
        Me.tsProperties_ExpirationDate.SuspendLayout()
        CType(Me.numProperties_MajorVersion, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.gbState.SuspendLayout()
        Me.tsState_Info.SuspendLayout()
        Me.tsState_ValidationState.SuspendLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.tpMisc.SuspendLayout()
        Me.gbFTP.SuspendLayout()
        Me.tsFTP_Password.SuspendLayout()
        Me.gbApp.SuspendLayout()
        Me.tsApp_RemoteFiles.SuspendLayout()
        Me.tsApp_AppData.SuspendLayout()
        CType(Me.numApp_MajorVersion, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.tpLog.SuspendLayout()
        Me.msMain.SuspendLayout()
        Me.SuspendLayout()
        '
        'ToolStripContainer1
        '
        Me.ToolStripContainer1.ContentPanel.AutoScroll = True
        Me.ToolStripContainer1.ContentPanel.Controls.Add(Me.tcMain)
        Me.ToolStripContainer1.ContentPanel.Size = New System.Drawing.Size(484, 437)
        Me.ToolStripContainer1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ToolStripContainer1.Location = New System.Drawing.Point(0, 0)
        Me.ToolStripContainer1.Name = "ToolStripContainer1"
        Me.ToolStripContainer1.Size = New System.Drawing.Size(484, 461)
        Me.ToolStripContainer1.TabIndex = 21
        Me.ToolStripContainer1.Text = "ToolStripContainer1"
        '
        'ToolStripContainer1.TopToolStripPanel
        '
        Me.ToolStripContainer1.TopToolStripPanel.Controls.Add(Me.msMain)
        '
        'tcMain
        '
        Me.tcMain.Controls.Add(Me.tpLicense)
        Me.tcMain.Controls.Add(Me.tpMisc)
        Me.tcMain.Controls.Add(Me.tpLog)
        Me.tcMain.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tcMain.Enabled = False
        Me.tcMain.Location = New System.Drawing.Point(0, 0)
        Me.tcMain.Name = "tcMain"
        Me.tcMain.SelectedIndex = 0
        Me.tcMain.Size = New System.Drawing.Size(484, 437)
        Me.tcMain.TabIndex = 201
        '
        'tpLicense
        '
        Me.tpLicense.Controls.Add(Me.gbProperties)
        Me.tpLicense.Controls.Add(Me.gbState)
        Me.tpLicense.Location = New System.Drawing.Point(4, 24)
        Me.tpLicense.Name = "tpLicense"
        Me.tpLicense.Padding = New System.Windows.Forms.Padding(3)
        Me.tpLicense.Size = New System.Drawing.Size(476, 409)
        Me.tpLicense.TabIndex = 0
        Me.tpLicense.Text = "License"
        Me.tpLicense.UseVisualStyleBackColor = True
        '
        'gbProperties
        '
        Me.gbProperties.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.gbProperties.Controls.Add(Me.lbProperties_Memory)
        Me.gbProperties.Controls.Add(Me.tbProperties_Memory)
        Me.gbProperties.Controls.Add(Me.lbProperties_Processor)
        Me.gbProperties.Controls.Add(Me.tbProperties_Processor)
        Me.gbProperties.Controls.Add(Me.lbProperties_Motherboard)
        Me.gbProperties.Controls.Add(Me.tbProperties_Motherboard)
        Me.gbProperties.Controls.Add(Me.pnProperties_LastUsageDate)
        Me.gbProperties.Controls.Add(Me.pnProperties_ExpirationDate)
        Me.gbProperties.Controls.Add(Me.cbProperties_Type)
        Me.gbProperties.Controls.Add(Me.lbProperties_App)
        Me.gbProperties.Controls.Add(Me.tbProperties_App)
        Me.gbProperties.Controls.Add(Me.lbProperties_Type)
        Me.gbProperties.Controls.Add(Me.lbProperties_Organization)
        Me.gbProperties.Controls.Add(Me.tbProperties_Organization)
        Me.gbProperties.Controls.Add(Me.numProperties_MajorVersion)
        Me.gbProperties.Controls.Add(Me.lbProperties_MajorVersion)
        Me.gbProperties.Location = New System.Drawing.Point(10, 90)
        Me.gbProperties.Name = "gbProperties"
        Me.gbProperties.Size = New System.Drawing.Size(455, 315)
        Me.gbProperties.TabIndex = 200
        Me.gbProperties.TabStop = False
        Me.gbProperties.Text = "Properties"
        '
        'lbProperties_Memory
        '
        Me.lbProperties_Memory.Location = New System.Drawing.Point(10, 165)
        Me.lbProperties_Memory.Name = "lbProperties_Memory"
        Me.lbProperties_Memory.Size = New System.Drawing.Size(120, 20)
        Me.lbProperties_Memory.TabIndex = 70
        Me.lbProperties_Memory.Text = "Memory"
        Me.lbProperties_Memory.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'tbProperties_Memory
        '
        Me.tbProperties_Memory.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
        Me.tbProperties_Memory.Location = New System.Drawing.Point(135, 165)
        Me.tbProperties_Memory.Multiline = True
        Me.tbProperties_Memory.Name = "tbProperties_Memory"
        Me.tbProperties_Memory.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.tbProperties_Memory.Size = New System.Drawing.Size(310, 45)
        Me.tbProperties_Memory.TabIndex = 71
        '
        'lbProperties_Processor
        '
        Me.lbProperties_Processor.Location = New System.Drawing.Point(10, 120)
        Me.lbProperties_Processor.Name = "lbProperties_Processor"
        Me.lbProperties_Processor.Size = New System.Drawing.Size(120, 20)
        Me.lbProperties_Processor.TabIndex = 60
        Me.lbProperties_Processor.Text = "Processor"
        Me.lbProperties_Processor.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'tbProperties_Processor
        '
        Me.tbProperties_Processor.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tbProperties_Processor.Location = New System.Drawing.Point(135, 120)
        Me.tbProperties_Processor.Multiline = True
        Me.tbProperties_Processor.Name = "tbProperties_Processor"
        Me.tbProperties_Processor.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.tbProperties_Processor.Size = New System.Drawing.Size(310, 40)
        Me.tbProperties_Processor.TabIndex = 61
        '
        'lbProperties_Motherboard
        '
        Me.lbProperties_Motherboard.Location = New System.Drawing.Point(10, 95)
        Me.lbProperties_Motherboard.Name = "lbProperties_Motherboard"
        Me.lbProperties_Motherboard.Size = New System.Drawing.Size(120, 20)
        Me.lbProperties_Motherboard.TabIndex = 50
        Me.lbProperties_Motherboard.Text = "Motherboard"
        Me.lbProperties_Motherboard.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'tbProperties_Motherboard
        '
        Me.tbProperties_Motherboard.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tbProperties_Motherboard.Location = New System.Drawing.Point(135, 95)
        Me.tbProperties_Motherboard.Name = "tbProperties_Motherboard"
        Me.tbProperties_Motherboard.Size = New System.Drawing.Size(310, 23)
        Me.tbProperties_Motherboard.TabIndex = 51
        '
        'pnProperties_LastUsageDate
        '
        Me.pnProperties_LastUsageDate.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.pnProperties_LastUsageDate.Controls.Add(Me.dtpProperties_LastUsageDate)
        Me.pnProperties_LastUsageDate.Controls.Add(Me.lbProperties_LastUsageDate)
        Me.pnProperties_LastUsageDate.Location = New System.Drawing.Point(5, 215)
        Me.pnProperties_LastUsageDate.Name = "pnProperties_LastUsageDate"
        Me.pnProperties_LastUsageDate.Size = New System.Drawing.Size(440, 25)
        Me.pnProperties_LastUsageDate.TabIndex = 80
        '
        'dtpProperties_LastUsageDate
        '
        Me.dtpProperties_LastUsageDate.CustomFormat = "dd/MM/yyyy hh:mm:ss"
        Me.dtpProperties_LastUsageDate.Format = System.Windows.Forms.DateTimePickerFormat.Custom
        Me.dtpProperties_LastUsageDate.Location = New System.Drawing.Point(130, 0)
        Me.dtpProperties_LastUsageDate.Name = "dtpProperties_LastUsageDate"
        Me.dtpProperties_LastUsageDate.Size = New System.Drawing.Size(150, 23)
        Me.dtpProperties_LastUsageDate.TabIndex = 82
        '
        'lbProperties_LastUsageDate
        '
        Me.lbProperties_LastUsageDate.Location = New System.Drawing.Point(5, 0)
        Me.lbProperties_LastUsageDate.Name = "lbProperties_LastUsageDate"
        Me.lbProperties_LastUsageDate.Size = New System.Drawing.Size(120, 20)
        Me.lbProperties_LastUsageDate.TabIndex = 81
        Me.lbProperties_LastUsageDate.Text = "Last usage date"
        Me.lbProperties_LastUsageDate.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'pnProperties_ExpirationDate
        '
        Me.pnProperties_ExpirationDate.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.pnProperties_ExpirationDate.Controls.Add(Me.tsProperties_ExpirationDate)
        Me.pnProperties_ExpirationDate.Controls.Add(Me.lbProperties_ExpirationDateInfo)
        Me.pnProperties_ExpirationDate.Controls.Add(Me.dtpProperties_ExpirationDate)
        Me.pnProperties_ExpirationDate.Controls.Add(Me.lbProperties_ExpirationDate)
        Me.pnProperties_ExpirationDate.Location = New System.Drawing.Point(5, 245)
        Me.pnProperties_ExpirationDate.Name = "pnProperties_ExpirationDate"
        Me.pnProperties_ExpirationDate.Size = New System.Drawing.Size(440, 50)
        Me.pnProperties_ExpirationDate.TabIndex = 90
        '
        'tsProperties_ExpirationDate
        '
        Me.tsProperties_ExpirationDate.Dock = System.Windows.Forms.DockStyle.None
        Me.tsProperties_ExpirationDate.GripMargin = New System.Windows.Forms.Padding(0)
        Me.tsProperties_ExpirationDate.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
        Me.tsProperties_ExpirationDate.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.tsProperties_ExpirationDate.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tsddbProperties_ExpirationDate})
        Me.tsProperties_ExpirationDate.Location = New System.Drawing.Point(285, 0)
        Me.tsProperties_ExpirationDate.Name = "tsProperties_ExpirationDate"
        Me.tsProperties_ExpirationDate.Padding = New System.Windows.Forms.Padding(0)
        Me.tsProperties_ExpirationDate.Size = New System.Drawing.Size(35, 27)
        Me.tsProperties_ExpirationDate.TabIndex = 93
        '
        'tsddbProperties_ExpirationDate
        '
        Me.tsddbProperties_ExpirationDate.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.tsddbProperties_ExpirationDate.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tsddbProperties_ExpirationDate_30Days, Me.tsddbProperties_ExpirationDate_90Days, Me.tsddbProperties_ExpirationDate_365Days})
        Me.tsddbProperties_ExpirationDate.Image = CType(resources.GetObject("tsddbProperties_ExpirationDate.Image"), System.Drawing.Image)
        Me.tsddbProperties_ExpirationDate.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tsddbProperties_ExpirationDate.Name = "tsddbProperties_ExpirationDate"
        Me.tsddbProperties_ExpirationDate.Size = New System.Drawing.Size(33, 24)
        Me.tsddbProperties_ExpirationDate.Text = "Extend date"
        '
        'tsddbProperties_ExpirationDate_30Days
        '
        Me.tsddbProperties_ExpirationDate_30Days.Name = "tsddbProperties_ExpirationDate_30Days"
        Me.tsddbProperties_ExpirationDate_30Days.Size = New System.Drawing.Size(119, 22)
        Me.tsddbProperties_ExpirationDate_30Days.Text = "30 days"
        '
        'tsddbProperties_ExpirationDate_90Days
        '
        Me.tsddbProperties_ExpirationDate_90Days.Name = "tsddbProperties_ExpirationDate_90Days"
        Me.tsddbProperties_ExpirationDate_90Days.Size = New System.Drawing.Size(119, 22)
        Me.tsddbProperties_ExpirationDate_90Days.Text = "90 days"
        '
        'tsddbProperties_ExpirationDate_365Days
        '
        Me.tsddbProperties_ExpirationDate_365Days.Name = "tsddbProperties_ExpirationDate_365Days"
        Me.tsddbProperties_ExpirationDate_365Days.Size = New System.Drawing.Size(119, 22)
        Me.tsddbProperties_ExpirationDate_365Days.Text = "365 days"
        '
        'lbProperties_ExpirationDateInfo
        '
        Me.lbProperties_ExpirationDateInfo.Location = New System.Drawing.Point(130, 25)
        Me.lbProperties_ExpirationDateInfo.Name = "lbProperties_ExpirationDateInfo"
        Me.lbProperties_ExpirationDateInfo.Size = New System.Drawing.Size(270, 20)
        Me.lbProperties_ExpirationDateInfo.TabIndex = 94
        Me.lbProperties_ExpirationDateInfo.Text = "Expiration: n/a"
        Me.lbProperties_ExpirationDateInfo.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'dtpProperties_ExpirationDate
        '
        Me.dtpProperties_ExpirationDate.Format = System.Windows.Forms.DateTimePickerFormat.[Short]
        Me.dtpProperties_ExpirationDate.Location = New System.Drawing.Point(130, 0)
        Me.dtpProperties_ExpirationDate.Name = "dtpProperties_ExpirationDate"
        Me.dtpProperties_ExpirationDate.Size = New System.Drawing.Size(150, 23)
        Me.dtpProperties_ExpirationDate.TabIndex = 92
        '
        'lbProperties_ExpirationDate
        '
        Me.lbProperties_ExpirationDate.Location = New System.Drawing.Point(5, 0)
        Me.lbProperties_ExpirationDate.Name = "lbProperties_ExpirationDate"
        Me.lbProperties_ExpirationDate.Size = New System.Drawing.Size(120, 20)
        Me.lbProperties_ExpirationDate.TabIndex = 91
        Me.lbProperties_ExpirationDate.Text = "Expiration date"
        Me.lbProperties_ExpirationDate.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'cbProperties_Type
        '
        Me.cbProperties_Type.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbProperties_Type.FormattingEnabled = True
        Me.cbProperties_Type.Items.AddRange(New Object() {"Unset", "Guest", "Free", "Evaluation", "Subscription", "Commercial"})
        Me.cbProperties_Type.Location = New System.Drawing.Point(135, 20)
        Me.cbProperties_Type.Name = "cbProperties_Type"
        Me.cbProperties_Type.Size = New System.Drawing.Size(150, 23)
        Me.cbProperties_Type.TabIndex = 11
        '
        'lbProperties_App
        '
        Me.lbProperties_App.Location = New System.Drawing.Point(10, 45)
        Me.lbProperties_App.Name = "lbProperties_App"
        Me.lbProperties_App.Size = New System.Drawing.Size(120, 20)
        Me.lbProperties_App.TabIndex = 20
        Me.lbProperties_App.Text = "App"
        Me.lbProperties_App.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'tbProperties_App
        '
        Me.tbProperties_App.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tbProperties_App.Location = New System.Drawing.Point(135, 45)
        Me.tbProperties_App.Name = "tbProperties_App"
        Me.tbProperties_App.Size = New System.Drawing.Size(310, 23)
        Me.tbProperties_App.TabIndex = 21
        '
        'lbProperties_Type
        '
        Me.lbProperties_Type.Location = New System.Drawing.Point(10, 20)
        Me.lbProperties_Type.Name = "lbProperties_Type"
        Me.lbProperties_Type.Size = New System.Drawing.Size(120, 20)
        Me.lbProperties_Type.TabIndex = 10
        Me.lbProperties_Type.Text = "Type"
        Me.lbProperties_Type.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lbProperties_Organization
        '
        Me.lbProperties_Organization.Location = New System.Drawing.Point(10, 70)
        Me.lbProperties_Organization.Name = "lbProperties_Organization"
        Me.lbProperties_Organization.Size = New System.Drawing.Size(120, 20)
        Me.lbProperties_Organization.TabIndex = 40
        Me.lbProperties_Organization.Text = "Organization"
        Me.lbProperties_Organization.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'tbProperties_Organization
        '
        Me.tbProperties_Organization.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tbProperties_Organization.Location = New System.Drawing.Point(135, 70)
        Me.tbProperties_Organization.Name = "tbProperties_Organization"
        Me.tbProperties_Organization.Size = New System.Drawing.Size(310, 23)
        Me.tbProperties_Organization.TabIndex = 41
        '
        'numProperties_MajorVersion
        '
        Me.numProperties_MajorVersion.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.numProperties_MajorVersion.Location = New System.Drawing.Point(400, 20)
        Me.numProperties_MajorVersion.Maximum = New Decimal(New Integer() {10, 0, 0, 0})
        Me.numProperties_MajorVersion.Name = "numProperties_MajorVersion"
        Me.numProperties_MajorVersion.Size = New System.Drawing.Size(45, 23)
        Me.numProperties_MajorVersion.TabIndex = 31
        Me.numProperties_MajorVersion.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.numProperties_MajorVersion.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'lbProperties_MajorVersion
        '
        Me.lbProperties_MajorVersion.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lbProperties_MajorVersion.Location = New System.Drawing.Point(290, 20)
        Me.lbProperties_MajorVersion.Name = "lbProperties_MajorVersion"
        Me.lbProperties_MajorVersion.Size = New System.Drawing.Size(100, 20)
        Me.lbProperties_MajorVersion.TabIndex = 30
        Me.lbProperties_MajorVersion.Text = "Major version"
        Me.lbProperties_MajorVersion.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'gbState
        '
        Me.gbState.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.gbState.Controls.Add(Me.tsState_Info)
        Me.gbState.Controls.Add(Me.tbState_Info)
        Me.gbState.Controls.Add(Me.lbState_Info)
        Me.gbState.Controls.Add(Me.tsState_ValidationState)
        Me.gbState.Controls.Add(Me.PictureBox1)
        Me.gbState.Controls.Add(Me.lbState_ValidationState)
        Me.gbState.Controls.Add(Me.cbState_ValidationState)
        Me.gbState.Location = New System.Drawing.Point(10, 10)
        Me.gbState.Name = "gbState"
        Me.gbState.Size = New System.Drawing.Size(455, 75)
        Me.gbState.TabIndex = 100
        Me.gbState.TabStop = False
        Me.gbState.Text = "State"
        '
        'tsState_Info
        '
        Me.tsState_Info.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tsState_Info.Dock = System.Windows.Forms.DockStyle.None
        Me.tsState_Info.GripMargin = New System.Windows.Forms.Padding(0)
        Me.tsState_Info.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
        Me.tsState_Info.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.tsState_Info.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tsmiState_Info_Update})
        Me.tsState_Info.Location = New System.Drawing.Point(420, 43)
        Me.tsState_Info.Name = "tsState_Info"
        Me.tsState_Info.Padding = New System.Windows.Forms.Padding(0)
        Me.tsState_Info.Size = New System.Drawing.Size(26, 27)
        Me.tsState_Info.TabIndex = 22
        '
        'tsmiState_Info_Update
        '
        Me.tsmiState_Info_Update.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.tsmiState_Info_Update.Image = CType(resources.GetObject("tsmiState_Info_Update.Image"), System.Drawing.Image)
        Me.tsmiState_Info_Update.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tsmiState_Info_Update.Name = "tsmiState_Info_Update"
        Me.tsmiState_Info_Update.Size = New System.Drawing.Size(24, 24)
        Me.tsmiState_Info_Update.Text = "Update"
        '
        'tbState_Info
        '
        Me.tbState_Info.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tbState_Info.Location = New System.Drawing.Point(135, 45)
        Me.tbState_Info.Name = "tbState_Info"
        Me.tbState_Info.ReadOnly = True
        Me.tbState_Info.Size = New System.Drawing.Size(280, 23)
        Me.tbState_Info.TabIndex = 21
        '
        'lbState_Info
        '
        Me.lbState_Info.Location = New System.Drawing.Point(10, 45)
        Me.lbState_Info.Name = "lbState_Info"
        Me.lbState_Info.Size = New System.Drawing.Size(120, 20)
        Me.lbState_Info.TabIndex = 20
        Me.lbState_Info.Text = "Info"
        Me.lbState_Info.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'tsState_ValidationState
        '
        Me.tsState_ValidationState.Dock = System.Windows.Forms.DockStyle.None
        Me.tsState_ValidationState.GripMargin = New System.Windows.Forms.Padding(0)
        Me.tsState_ValidationState.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
        Me.tsState_ValidationState.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.tsState_ValidationState.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tsmiState_ValidationState_LocalPath, Me.tsmiState_ValidationState_RemotePath})
        Me.tsState_ValidationState.Location = New System.Drawing.Point(290, 20)
        Me.tsState_ValidationState.Name = "tsState_ValidationState"
        Me.tsState_ValidationState.Padding = New System.Windows.Forms.Padding(0)
        Me.tsState_ValidationState.Size = New System.Drawing.Size(50, 27)
        Me.tsState_ValidationState.TabIndex = 12
        '
        'tsmiState_ValidationState_LocalPath
        '
        Me.tsmiState_ValidationState_LocalPath.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.tsmiState_ValidationState_LocalPath.Image = CType(resources.GetObject("tsmiState_ValidationState_LocalPath.Image"), System.Drawing.Image)
        Me.tsmiState_ValidationState_LocalPath.ImageTransparentColor = System.Drawing.Color.White
        Me.tsmiState_ValidationState_LocalPath.Name = "tsmiState_ValidationState_LocalPath"
        Me.tsmiState_ValidationState_LocalPath.Size = New System.Drawing.Size(24, 24)
        Me.tsmiState_ValidationState_LocalPath.Text = "Browse local folder"
        '
        'tsmiState_ValidationState_RemotePath
        '
        Me.tsmiState_ValidationState_RemotePath.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.tsmiState_ValidationState_RemotePath.Image = CType(resources.GetObject("tsmiState_ValidationState_RemotePath.Image"), System.Drawing.Image)
        Me.tsmiState_ValidationState_RemotePath.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tsmiState_ValidationState_RemotePath.Name = "tsmiState_ValidationState_RemotePath"
        Me.tsmiState_ValidationState_RemotePath.Size = New System.Drawing.Size(24, 24)
        Me.tsmiState_ValidationState_RemotePath.Text = "Browse remote file"
        '
        'PictureBox1
        '
        Me.PictureBox1.Location = New System.Drawing.Point(430, 20)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(20, 20)
        Me.PictureBox1.TabIndex = 271
        Me.PictureBox1.TabStop = False
        Me.PictureBox1.Visible = False
        '
        'lbState_ValidationState
        '
        Me.lbState_ValidationState.Location = New System.Drawing.Point(10, 20)
        Me.lbState_ValidationState.Name = "lbState_ValidationState"
        Me.lbState_ValidationState.Size = New System.Drawing.Size(120, 20)
        Me.lbState_ValidationState.TabIndex = 10
        Me.lbState_ValidationState.Text = "Validation state"
        Me.lbState_ValidationState.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'cbState_ValidationState
        '
        Me.cbState_ValidationState.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbState_ValidationState.Enabled = False
        Me.cbState_ValidationState.FormattingEnabled = True
        Me.cbState_ValidationState.Items.AddRange(New Object() {"True", "False"})
        Me.cbState_ValidationState.Location = New System.Drawing.Point(135, 20)
        Me.cbState_ValidationState.Name = "cbState_ValidationState"
        Me.cbState_ValidationState.Size = New System.Drawing.Size(150, 23)
        Me.cbState_ValidationState.TabIndex = 11
        '
        'tpMisc
        '
        Me.tpMisc.Controls.Add(Me.gbFTP)
        Me.tpMisc.Controls.Add(Me.gbApp)
        Me.tpMisc.Location = New System.Drawing.Point(4, 24)
        Me.tpMisc.Name = "tpMisc"
        Me.tpMisc.Padding = New System.Windows.Forms.Padding(3)
        Me.tpMisc.Size = New System.Drawing.Size(476, 409)
        Me.tpMisc.TabIndex = 1
        Me.tpMisc.Text = "Misc"
        Me.tpMisc.UseVisualStyleBackColor = True
        '
        'gbFTP
        '
        Me.gbFTP.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.gbFTP.Controls.Add(Me.tsFTP_Password)
        Me.gbFTP.Controls.Add(Me.tbFTP_Password)
        Me.gbFTP.Controls.Add(Me.lbFTP_Password)
        Me.gbFTP.Controls.Add(Me.tbFTP_User)
        Me.gbFTP.Controls.Add(Me.lbFTP_User)
        Me.gbFTP.Controls.Add(Me.tbFTP_HostName)
        Me.gbFTP.Controls.Add(Me.lbFTP_HostName)
        Me.gbFTP.Location = New System.Drawing.Point(10, 196)
        Me.gbFTP.Name = "gbFTP"
        Me.gbFTP.Size = New System.Drawing.Size(455, 105)
        Me.gbFTP.TabIndex = 400
        Me.gbFTP.TabStop = False
        Me.gbFTP.Text = "FTP"
        '
        'tsFTP_Password
        '
        Me.tsFTP_Password.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tsFTP_Password.Dock = System.Windows.Forms.DockStyle.None
        Me.tsFTP_Password.GripMargin = New System.Windows.Forms.Padding(0)
        Me.tsFTP_Password.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
        Me.tsFTP_Password.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.tsFTP_Password.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tsmiFTP_Password_Show, Me.tsmiFTP_Password_Ping})
        Me.tsFTP_Password.Location = New System.Drawing.Point(396, 70)
        Me.tsFTP_Password.Name = "tsFTP_Password"
        Me.tsFTP_Password.Padding = New System.Windows.Forms.Padding(0)
        Me.tsFTP_Password.Size = New System.Drawing.Size(50, 27)
        Me.tsFTP_Password.TabIndex = 32
        '
        'tsmiFTP_Password_Show
        '
        Me.tsmiFTP_Password_Show.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.tsmiFTP_Password_Show.Image = CType(resources.GetObject("tsmiFTP_Password_Show.Image"), System.Drawing.Image)
        Me.tsmiFTP_Password_Show.ImageTransparentColor = System.Drawing.Color.White
        Me.tsmiFTP_Password_Show.Name = "tsmiFTP_Password_Show"
        Me.tsmiFTP_Password_Show.Size = New System.Drawing.Size(24, 24)
        Me.tsmiFTP_Password_Show.Text = "Show"
        '
        'tsmiFTP_Password_Ping
        '
        Me.tsmiFTP_Password_Ping.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.tsmiFTP_Password_Ping.Image = CType(resources.GetObject("tsmiFTP_Password_Ping.Image"), System.Drawing.Image)
        Me.tsmiFTP_Password_Ping.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tsmiFTP_Password_Ping.Name = "tsmiFTP_Password_Ping"
        Me.tsmiFTP_Password_Ping.Size = New System.Drawing.Size(24, 24)
        Me.tsmiFTP_Password_Ping.Text = "Ping"
        '
        'tbFTP_Password
        '
        Me.tbFTP_Password.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tbFTP_Password.Location = New System.Drawing.Point(135, 70)
        Me.tbFTP_Password.Name = "tbFTP_Password"
        Me.tbFTP_Password.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.tbFTP_Password.Size = New System.Drawing.Size(255, 23)
        Me.tbFTP_Password.TabIndex = 31
        Me.tbFTP_Password.Text = "<ftp-password>"
        '
        'lbFTP_Password
        '
        Me.lbFTP_Password.Location = New System.Drawing.Point(10, 70)
        Me.lbFTP_Password.Name = "lbFTP_Password"
        Me.lbFTP_Password.Size = New System.Drawing.Size(120, 20)
        Me.lbFTP_Password.TabIndex = 30
        Me.lbFTP_Password.Text = "Password"
        Me.lbFTP_Password.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'tbFTP_User
        '
        Me.tbFTP_User.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tbFTP_User.Location = New System.Drawing.Point(135, 45)
        Me.tbFTP_User.Name = "tbFTP_User"
        Me.tbFTP_User.Size = New System.Drawing.Size(309, 23)
        Me.tbFTP_User.TabIndex = 21
        Me.tbFTP_User.Text = "app@company.example"
        '
        'lbFTP_User
        '
        Me.lbFTP_User.Location = New System.Drawing.Point(10, 45)
        Me.lbFTP_User.Name = "lbFTP_User"
        Me.lbFTP_User.Size = New System.Drawing.Size(120, 20)
        Me.lbFTP_User.TabIndex = 20
        Me.lbFTP_User.Text = "User"
        Me.lbFTP_User.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'tbFTP_HostName
        '
        Me.tbFTP_HostName.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tbFTP_HostName.Location = New System.Drawing.Point(135, 20)
        Me.tbFTP_HostName.Name = "tbFTP_HostName"
        Me.tbFTP_HostName.Size = New System.Drawing.Size(309, 23)
        Me.tbFTP_HostName.TabIndex = 11
        Me.tbFTP_HostName.Text = "ftp.company.example"
        '
        'lbFTP_HostName
        '
        Me.lbFTP_HostName.Location = New System.Drawing.Point(10, 20)
        Me.lbFTP_HostName.Name = "lbFTP_HostName"
        Me.lbFTP_HostName.Size = New System.Drawing.Size(120, 20)
        Me.lbFTP_HostName.TabIndex = 10
        Me.lbFTP_HostName.Text = "Host name"
        Me.lbFTP_HostName.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'gbApp
        '
        Me.gbApp.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.gbApp.Controls.Add(Me.tsApp_RemoteFiles)
        Me.gbApp.Controls.Add(Me.tsApp_AppData)
        Me.gbApp.Controls.Add(Me.tbApp_RemoteFiles)
        Me.gbApp.Controls.Add(Me.lbApp_RemoteFiles)
        Me.gbApp.Controls.Add(Me.tbApp_AppData)
        Me.gbApp.Controls.Add(Me.lbApp_AppData)
        Me.gbApp.Controls.Add(Me.numApp_MajorVersion)
        Me.gbApp.Controls.Add(Me.lbApp_MajorVersion)
        Me.gbApp.Controls.Add(Me.tbApp_Name)
        Me.gbApp.Controls.Add(Me.lbApp_Name)
        Me.gbApp.Controls.Add(Me.tbApp_Id)
        Me.gbApp.Controls.Add(Me.cbApp_Type)
        Me.gbApp.Controls.Add(Me.lbApp_Type)
        Me.gbApp.Controls.Add(Me.lbApp_Id)
        Me.gbApp.Location = New System.Drawing.Point(10, 10)
        Me.gbApp.Name = "gbApp"
        Me.gbApp.Size = New System.Drawing.Size(455, 180)
        Me.gbApp.TabIndex = 300
        Me.gbApp.TabStop = False
        Me.gbApp.Text = "App"
        '
        'tsApp_RemoteFiles
        '
        Me.tsApp_RemoteFiles.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tsApp_RemoteFiles.Dock = System.Windows.Forms.DockStyle.None
        Me.tsApp_RemoteFiles.GripMargin = New System.Windows.Forms.Padding(0)
        Me.tsApp_RemoteFiles.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
        Me.tsApp_RemoteFiles.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.tsApp_RemoteFiles.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tsmiApp_RemoteFiles_Browse})
        Me.tsApp_RemoteFiles.Location = New System.Drawing.Point(420, 147)
        Me.tsApp_RemoteFiles.Name = "tsApp_RemoteFiles"
        Me.tsApp_RemoteFiles.Padding = New System.Windows.Forms.Padding(0)
        Me.tsApp_RemoteFiles.Size = New System.Drawing.Size(26, 27)
        Me.tsApp_RemoteFiles.TabIndex = 62
        '
        'tsmiApp_RemoteFiles_Browse
        '
        Me.tsmiApp_RemoteFiles_Browse.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.tsmiApp_RemoteFiles_Browse.Image = CType(resources.GetObject("tsmiApp_RemoteFiles_Browse.Image"), System.Drawing.Image)
        Me.tsmiApp_RemoteFiles_Browse.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tsmiApp_RemoteFiles_Browse.Name = "tsmiApp_RemoteFiles_Browse"
        Me.tsmiApp_RemoteFiles_Browse.Size = New System.Drawing.Size(24, 24)
        Me.tsmiApp_RemoteFiles_Browse.Text = "Browse remote folder"
        '
        'tsApp_AppData
        '
        Me.tsApp_AppData.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tsApp_AppData.Dock = System.Windows.Forms.DockStyle.None
        Me.tsApp_AppData.GripMargin = New System.Windows.Forms.Padding(0)
        Me.tsApp_AppData.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
        Me.tsApp_AppData.ImageScalingSize = New System.Drawing.Size(20, 20)
        Me.tsApp_AppData.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tsmiApp_AppData_Browse})
        Me.tsApp_AppData.Location = New System.Drawing.Point(420, 120)
        Me.tsApp_AppData.Name = "tsApp_AppData"
        Me.tsApp_AppData.Padding = New System.Windows.Forms.Padding(0)
        Me.tsApp_AppData.Size = New System.Drawing.Size(26, 27)
        Me.tsApp_AppData.TabIndex = 52
        Me.tsApp_AppData.Text = "Browse"
        '
        'tsmiApp_AppData_Browse
        '
        Me.tsmiApp_AppData_Browse.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image
        Me.tsmiApp_AppData_Browse.Image = CType(resources.GetObject("tsmiApp_AppData_Browse.Image"), System.Drawing.Image)
        Me.tsmiApp_AppData_Browse.ImageTransparentColor = System.Drawing.Color.White
        Me.tsmiApp_AppData_Browse.Name = "tsmiApp_AppData_Browse"
        Me.tsmiApp_AppData_Browse.Size = New System.Drawing.Size(24, 24)
        Me.tsmiApp_AppData_Browse.Text = "Browse local folder"
        '
        'tbApp_RemoteFiles
        '
        Me.tbApp_RemoteFiles.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tbApp_RemoteFiles.Location = New System.Drawing.Point(135, 145)
        Me.tbApp_RemoteFiles.Name = "tbApp_RemoteFiles"
        Me.tbApp_RemoteFiles.Size = New System.Drawing.Size(280, 23)
        Me.tbApp_RemoteFiles.TabIndex = 61
        '
        'lbApp_RemoteFiles
        '
        Me.lbApp_RemoteFiles.Location = New System.Drawing.Point(10, 145)
        Me.lbApp_RemoteFiles.Name = "lbApp_RemoteFiles"
        Me.lbApp_RemoteFiles.Size = New System.Drawing.Size(120, 20)
        Me.lbApp_RemoteFiles.TabIndex = 60
        Me.lbApp_RemoteFiles.Text = "Remote files"
        Me.lbApp_RemoteFiles.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'tbApp_AppData
        '
        Me.tbApp_AppData.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tbApp_AppData.Location = New System.Drawing.Point(135, 120)
        Me.tbApp_AppData.Name = "tbApp_AppData"
        Me.tbApp_AppData.Size = New System.Drawing.Size(280, 23)
        Me.tbApp_AppData.TabIndex = 51
        '
        'lbApp_AppData
        '
        Me.lbApp_AppData.Location = New System.Drawing.Point(10, 120)
        Me.lbApp_AppData.Name = "lbApp_AppData"
        Me.lbApp_AppData.Size = New System.Drawing.Size(120, 20)
        Me.lbApp_AppData.TabIndex = 50
        Me.lbApp_AppData.Text = "App data"
        Me.lbApp_AppData.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'numApp_MajorVersion
        '
        Me.numApp_MajorVersion.Location = New System.Drawing.Point(135, 95)
        Me.numApp_MajorVersion.Maximum = New Decimal(New Integer() {10, 0, 0, 0})
        Me.numApp_MajorVersion.Name = "numApp_MajorVersion"
        Me.numApp_MajorVersion.Size = New System.Drawing.Size(45, 23)
        Me.numApp_MajorVersion.TabIndex = 41
        Me.numApp_MajorVersion.TextAlign = System.Windows.Forms.HorizontalAlignment.Right
        Me.numApp_MajorVersion.Value = New Decimal(New Integer() {1, 0, 0, 0})
        '
        'lbApp_MajorVersion
        '
        Me.lbApp_MajorVersion.Location = New System.Drawing.Point(10, 95)
        Me.lbApp_MajorVersion.Name = "lbApp_MajorVersion"
        Me.lbApp_MajorVersion.Size = New System.Drawing.Size(120, 20)
        Me.lbApp_MajorVersion.TabIndex = 40
        Me.lbApp_MajorVersion.Text = "Major version"
        Me.lbApp_MajorVersion.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'tbApp_Name
        '
        Me.tbApp_Name.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tbApp_Name.Location = New System.Drawing.Point(135, 70)
        Me.tbApp_Name.Name = "tbApp_Name"
        Me.tbApp_Name.Size = New System.Drawing.Size(309, 23)
        Me.tbApp_Name.TabIndex = 31
        '
        'lbApp_Name
        '
        Me.lbApp_Name.Location = New System.Drawing.Point(10, 70)
        Me.lbApp_Name.Name = "lbApp_Name"
        Me.lbApp_Name.Size = New System.Drawing.Size(120, 20)
        Me.lbApp_Name.TabIndex = 30
        Me.lbApp_Name.Text = "Name"
        Me.lbApp_Name.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'tbApp_Id
        '
        Me.tbApp_Id.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tbApp_Id.Location = New System.Drawing.Point(135, 45)
        Me.tbApp_Id.Name = "tbApp_Id"
        Me.tbApp_Id.Size = New System.Drawing.Size(309, 23)
        Me.tbApp_Id.TabIndex = 21
        '
        'cbApp_Type
        '
        Me.cbApp_Type.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cbApp_Type.FormattingEnabled = True
        Me.cbApp_Type.Location = New System.Drawing.Point(135, 20)
        Me.cbApp_Type.Name = "cbApp_Type"
        Me.cbApp_Type.Size = New System.Drawing.Size(150, 23)
        Me.cbApp_Type.TabIndex = 11
        '
        'lbApp_Type
        '
        Me.lbApp_Type.Location = New System.Drawing.Point(10, 20)
        Me.lbApp_Type.Name = "lbApp_Type"
        Me.lbApp_Type.Size = New System.Drawing.Size(120, 20)
        Me.lbApp_Type.TabIndex = 10
        Me.lbApp_Type.Text = "Type"
        Me.lbApp_Type.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'lbApp_Id
        '
        Me.lbApp_Id.Location = New System.Drawing.Point(10, 45)
        Me.lbApp_Id.Name = "lbApp_Id"
        Me.lbApp_Id.Size = New System.Drawing.Size(120, 20)
        Me.lbApp_Id.TabIndex = 20
        Me.lbApp_Id.Text = "Id"
        Me.lbApp_Id.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'tpLog
        '
        Me.tpLog.Controls.Add(Me.tbLicenseLog)
        Me.tpLog.Location = New System.Drawing.Point(4, 24)
        Me.tpLog.Name = "tpLog"
        Me.tpLog.Size = New System.Drawing.Size(476, 409)
        Me.tpLog.TabIndex = 2
        Me.tpLog.Text = "Log"
        Me.tpLog.UseVisualStyleBackColor = True
        '
        'tbLicenseLog
        '
        Me.tbLicenseLog.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tbLicenseLog.Location = New System.Drawing.Point(0, 0)
        Me.tbLicenseLog.Multiline = True
        Me.tbLicenseLog.Name = "tbLicenseLog"
        Me.tbLicenseLog.ReadOnly = True
        Me.tbLicenseLog.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.tbLicenseLog.Size = New System.Drawing.Size(476, 409)
        Me.tbLicenseLog.TabIndex = 0
        '
        'msMain
        '
        Me.msMain.Dock = System.Windows.Forms.DockStyle.None
        Me.msMain.Enabled = False
        Me.msMain.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.msFile, Me.msMainTools})
        Me.msMain.Location = New System.Drawing.Point(0, 0)
        Me.msMain.Name = "msMain"
        Me.msMain.Size = New System.Drawing.Size(484, 24)
        Me.msMain.TabIndex = 0
        Me.msMain.Text = "MenuStrip1"
        '
        'msFile
        '
        Me.msFile.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.msFile_Load, Me.msFile_Save, Me.msFile_Delete})
        Me.msFile.Name = "msFile"
        Me.msFile.Size = New System.Drawing.Size(37, 20)
        Me.msFile.Text = "File"
        '
        'msFile_Load
        '
        Me.msFile_Load.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.msFile_Load_AppData, Me.msFile_Load_RemoteServer})
        Me.msFile_Load.Name = "msFile_Load"
        Me.msFile_Load.Size = New System.Drawing.Size(180, 22)
        Me.msFile_Load.Text = "Load"
        '
        'msFile_Load_AppData
        '
        Me.msFile_Load_AppData.Name = "msFile_Load_AppData"
        Me.msFile_Load_AppData.Size = New System.Drawing.Size(149, 22)
        Me.msFile_Load_AppData.Text = "App data"
        '
        'msFile_Load_RemoteServer
        '
        Me.msFile_Load_RemoteServer.Name = "msFile_Load_RemoteServer"
        Me.msFile_Load_RemoteServer.Size = New System.Drawing.Size(149, 22)
        Me.msFile_Load_RemoteServer.Text = "Remote server"
        '
        'msFile_Save
        '
        Me.msFile_Save.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.msFile_Save_AppData, Me.msFile_Save_RemoteServer})
        Me.msFile_Save.Name = "msFile_Save"
        Me.msFile_Save.Size = New System.Drawing.Size(180, 22)
        Me.msFile_Save.Text = "Save"
        '
        'msFile_Save_AppData
        '
        Me.msFile_Save_AppData.Name = "msFile_Save_AppData"
        Me.msFile_Save_AppData.Size = New System.Drawing.Size(180, 22)
        Me.msFile_Save_AppData.Text = "App data"
        '
        'msFile_Save_RemoteServer
        '
        Me.msFile_Save_RemoteServer.Name = "msFile_Save_RemoteServer"
        Me.msFile_Save_RemoteServer.Size = New System.Drawing.Size(180, 22)
        Me.msFile_Save_RemoteServer.Text = "Remote server"
        '
        'msFile_Delete
        '
        Me.msFile_Delete.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.msFile_Delete_AppData, Me.msFile_Delete_RemoteServer})
        Me.msFile_Delete.Name = "msFile_Delete"
        Me.msFile_Delete.Size = New System.Drawing.Size(180, 22)
        Me.msFile_Delete.Text = "Delete"
        '
        'msFile_Delete_AppData
        '
        Me.msFile_Delete_AppData.Name = "msFile_Delete_AppData"
        Me.msFile_Delete_AppData.Size = New System.Drawing.Size(180, 22)
        Me.msFile_Delete_AppData.Text = "App data"
        '
        'msFile_Delete_RemoteServer
        '
        Me.msFile_Delete_RemoteServer.Name = "msFile_Delete_RemoteServer"
        Me.msFile_Delete_RemoteServer.Size = New System.Drawing.Size(180, 22)
        Me.msFile_Delete_RemoteServer.Text = "Remote server"
        '
        'msMainTools
        '
        Me.msMainTools.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.msMainTools_Cryptography, Me.msMainTools_Hardware})
        Me.msMainTools.Name = "msMainTools"
        Me.msMainTools.Size = New System.Drawing.Size(47, 20)
        Me.msMainTools.Text = "Tools"
        '
        'msMainTools_Cryptography
        '
        Me.msMainTools_Cryptography.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.msMainTools_Cryptography_Encode, Me.msMainTools_Cryptography_Decode})
        Me.msMainTools_Cryptography.Name = "msMainTools_Cryptography"
        Me.msMainTools_Cryptography.Size = New System.Drawing.Size(147, 22)
        Me.msMainTools_Cryptography.Text = "Cryptography"
        '
        'msMainTools_Cryptography_Encode
        '
        Me.msMainTools_Cryptography_Encode.Name = "msMainTools_Cryptography_Encode"
        Me.msMainTools_Cryptography_Encode.Size = New System.Drawing.Size(114, 22)
        Me.msMainTools_Cryptography_Encode.Text = "Encode"
        '
        'msMainTools_Cryptography_Decode
        '
        Me.msMainTools_Cryptography_Decode.Name = "msMainTools_Cryptography_Decode"
        Me.msMainTools_Cryptography_Decode.Size = New System.Drawing.Size(114, 22)
        Me.msMainTools_Cryptography_Decode.Text = "Decode"
        '
        'msMainTools_Hardware
        '
        Me.msMainTools_Hardware.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.msMainTools_Hardware_Import, Me.msMainTools_Hardware_Export})
        Me.msMainTools_Hardware.Name = "msMainTools_Hardware"
        Me.msMainTools_Hardware.Size = New System.Drawing.Size(147, 22)
        Me.msMainTools_Hardware.Text = "Hardware"
        '
        'msMainTools_Hardware_Import
        '
        Me.msMainTools_Hardware_Import.Name = "msMainTools_Hardware_Import"
        Me.msMainTools_Hardware_Import.Size = New System.Drawing.Size(110, 22)
        Me.msMainTools_Hardware_Import.Text = "Import"
        '
        'msMainTools_Hardware_Export
        '
        Me.msMainTools_Hardware_Export.Name = "msMainTools_Hardware_Export"
        Me.msMainTools_Hardware_Export.Size = New System.Drawing.Size(110, 22)
        Me.msMainTools_Hardware_Export.Text = "Export"
        '
        'tUpdateMenu
        '
        Me.tUpdateMenu.Enabled = True
        Me.tUpdateMenu.Interval = 250
        '
        'wf_LicenseTools
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.ClientSize = New System.Drawing.Size(484, 461)
        Me.Controls.Add(Me.ToolStripContainer1)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "wf_LicenseTools"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Show
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "License Tools"
        Me.ToolStripContainer1.ContentPanel.ResumeLayout(False)
        Me.ToolStripContainer1.TopToolStripPanel.ResumeLayout(False)
        Me.ToolStripContainer1.TopToolStripPanel.PerformLayout()
        Me.ToolStripContainer1.ResumeLayout(False)
        Me.ToolStripContainer1.PerformLayout()
        Me.tcMain.ResumeLayout(False)
        Me.tpLicense.ResumeLayout(False)
        Me.gbProperties.ResumeLayout(False)
        Me.gbProperties.PerformLayout()
        Me.pnProperties_LastUsageDate.ResumeLayout(False)
        Me.pnProperties_ExpirationDate.ResumeLayout(False)
        Me.pnProperties_ExpirationDate.PerformLayout()
        Me.tsProperties_ExpirationDate.ResumeLayout(False)
        Me.tsProperties_ExpirationDate.PerformLayout()
        CType(Me.numProperties_MajorVersion, System.ComponentModel.ISupportInitialize).EndInit()
        Me.gbState.ResumeLayout(False)
        Me.gbState.PerformLayout()
        Me.tsState_Info.ResumeLayout(False)
        Me.tsState_Info.PerformLayout()
        Me.tsState_ValidationState.ResumeLayout(False)
        Me.tsState_ValidationState.PerformLayout()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.tpMisc.ResumeLayout(False)
        Me.gbFTP.ResumeLayout(False)
        Me.gbFTP.PerformLayout()
        Me.tsFTP_Password.ResumeLayout(False)
        Me.tsFTP_Password.PerformLayout()
        Me.gbApp.ResumeLayout(False)
        Me.gbApp.PerformLayout()
        Me.tsApp_RemoteFiles.ResumeLayout(False)
        Me.tsApp_RemoteFiles.PerformLayout()
        Me.tsApp_AppData.ResumeLayout(False)
        Me.tsApp_AppData.PerformLayout()
        CType(Me.numApp_MajorVersion, System.ComponentModel.ISupportInitialize).EndInit()
        Me.tpLog.ResumeLayout(False)
        Me.tpLog.PerformLayout()
        Me.msMain.ResumeLayout(False)
        Me.msMain.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents ToolStripContainer1 As ToolStripContainer
    Friend WithEvents msMain As MenuStrip
    Friend WithEvents ToolTip As ToolTip
    Friend WithEvents tUpdateMenu As Timer
    Friend WithEvents PictureBox1 As PictureBox
    Friend WithEvents msFile As ToolStripMenuItem
    Friend WithEvents msFile_Load As ToolStripMenuItem
    Friend WithEvents msFile_Load_AppData As ToolStripMenuItem
    Friend WithEvents msFile_Load_RemoteServer As ToolStripMenuItem
    Friend WithEvents msFile_Save As ToolStripMenuItem
    Friend WithEvents msFile_Save_AppData As ToolStripMenuItem
    Friend WithEvents msFile_Save_RemoteServer As ToolStripMenuItem
    Friend WithEvents msFile_Delete As ToolStripMenuItem
    Friend WithEvents msFile_Delete_AppData As ToolStripMenuItem
    Friend WithEvents msFile_Delete_RemoteServer As ToolStripMenuItem
    Friend WithEvents msMainTools As ToolStripMenuItem
    Friend WithEvents msMainTools_Cryptography As ToolStripMenuItem
    Friend WithEvents msMainTools_Cryptography_Encode As ToolStripMenuItem
    Friend WithEvents msMainTools_Cryptography_Decode As ToolStripMenuItem
    Friend WithEvents msMainTools_Hardware As ToolStripMenuItem
    Friend WithEvents msMainTools_Hardware_Import As ToolStripMenuItem
    Friend WithEvents msMainTools_Hardware_Export As ToolStripMenuItem
    Friend WithEvents tcMain As TabControl
    Friend WithEvents tpLicense As TabPage
    Friend WithEvents tpMisc As TabPage
    Friend WithEvents tpLog As TabPage
    Friend WithEvents gbState As GroupBox
    Friend WithEvents tsState_ValidationState As ToolStrip
    Friend WithEvents tsmiState_ValidationState_LocalPath As ToolStripButton
    Friend WithEvents tsmiState_ValidationState_RemotePath As ToolStripButton
    Friend WithEvents lbState_ValidationState As Label
    Friend WithEvents cbState_ValidationState As ComboBox
    Friend WithEvents lbState_Info As Label
    Friend WithEvents tbState_Info As TextBox
    Friend WithEvents tsState_Info As ToolStrip
    Friend WithEvents tsmiState_Info_Update As ToolStripButton
    Friend WithEvents gbProperties As GroupBox
    Friend WithEvents lbProperties_Type As Label
    Friend WithEvents cbProperties_Type As ComboBox
    Friend WithEvents lbProperties_MajorVersion As Label
    Friend WithEvents numProperties_MajorVersion As NumericUpDown
    Friend WithEvents lbProperties_App As Label
    Friend WithEvents tbProperties_App As TextBox
    Friend WithEvents lbProperties_Organization As Label
    Friend WithEvents tbProperties_Organization As TextBox
    Friend WithEvents pnProperties_LastUsageDate As Panel
    Friend WithEvents lbProperties_LastUsageDate As Label
    Friend WithEvents dtpProperties_LastUsageDate As DateTimePicker
    Friend WithEvents pnProperties_ExpirationDate As Panel
    Friend WithEvents lbProperties_ExpirationDate As Label
    Friend WithEvents dtpProperties_ExpirationDate As DateTimePicker
    Friend WithEvents lbProperties_ExpirationDateInfo As Label
    Friend WithEvents tsProperties_ExpirationDate As ToolStrip
    Friend WithEvents tsddbProperties_ExpirationDate As ToolStripDropDownButton
    Friend WithEvents tsddbProperties_ExpirationDate_30Days As ToolStripMenuItem
    Friend WithEvents tsddbProperties_ExpirationDate_90Days As ToolStripMenuItem
    Friend WithEvents tsddbProperties_ExpirationDate_365Days As ToolStripMenuItem
    Friend WithEvents gbApp As GroupBox
    Friend WithEvents lbApp_Type As Label
    Friend WithEvents cbApp_Type As ComboBox
    Friend WithEvents lbApp_Id As Label
    Friend WithEvents tbApp_Id As TextBox
    Friend WithEvents lbApp_Name As Label
    Friend WithEvents tbApp_Name As TextBox
    Friend WithEvents lbApp_MajorVersion As Label
    Friend WithEvents numApp_MajorVersion As NumericUpDown
    Friend WithEvents lbApp_AppData As Label
    Friend WithEvents tbApp_AppData As TextBox
    Friend WithEvents tsApp_AppData As ToolStrip
    Friend WithEvents tsmiApp_AppData_Browse As ToolStripButton
    Friend WithEvents lbApp_RemoteFiles As Label
    Friend WithEvents tbApp_RemoteFiles As TextBox
    Friend WithEvents tsApp_RemoteFiles As ToolStrip
    Friend WithEvents tsmiApp_RemoteFiles_Browse As ToolStripButton
    Friend WithEvents gbFTP As GroupBox
    Friend WithEvents tsFTP_Password As ToolStrip
    Friend WithEvents tsmiFTP_Password_Show As ToolStripButton
    Friend WithEvents tbFTP_Password As TextBox
    Friend WithEvents lbFTP_Password As Label
    Friend WithEvents tbFTP_User As TextBox
    Friend WithEvents lbFTP_User As Label
    Friend WithEvents tbFTP_HostName As TextBox
    Friend WithEvents lbFTP_HostName As Label
    Friend WithEvents tsmiFTP_Password_Ping As ToolStripButton
    Friend WithEvents tbLicenseLog As TextBox
    Friend WithEvents lbProperties_Memory As Label
    Friend WithEvents tbProperties_Memory As TextBox
    Friend WithEvents lbProperties_Processor As Label
    Friend WithEvents tbProperties_Processor As TextBox
    Friend WithEvents lbProperties_Motherboard As Label
    Friend WithEvents tbProperties_Motherboard As TextBox
End Class
