Partial Class frmMain
    Inherits System.Windows.Forms.Form

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMain))
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.cmdSetDate = New System.Windows.Forms.Button()
        Me.cmdSetLoggingInterval = New System.Windows.Forms.Button()
        Me.cmdToggleExtraStatus = New System.Windows.Forms.Button()
        Me.cmdTest = New System.Windows.Forms.Button()
        Me.chkSyncDateAfterDownloadOrErase = New System.Windows.Forms.CheckBox()
        Me.cmdAutoFind = New System.Windows.Forms.Button()
        Me.cboPressureUnit = New System.Windows.Forms.ComboBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.cboAlarmHigh1 = New System.Windows.Forms.ComboBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.txtCommDelay = New System.Windows.Forms.TextBox()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.cboTempUnit = New System.Windows.Forms.ComboBox()
        Me.picImport = New System.Windows.Forms.PictureBox()
        Me.mnuPicDownload = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.mnuBrowseAP3File = New System.Windows.Forms.ToolStripMenuItem()
        Me.picDownload = New System.Windows.Forms.PictureBox()
        Me.picContactUs = New System.Windows.Forms.PictureBox()
        Me.picVisitUs = New System.Windows.Forms.PictureBox()
        Me.picVMC = New System.Windows.Forms.PictureBox()
        Me.picZenteNor = New System.Windows.Forms.PictureBox()
        Me.picSettingsTab = New System.Windows.Forms.PictureBox()
        Me.picDownloadTab = New System.Windows.Forms.PictureBox()
        Me.picBannerAd = New System.Windows.Forms.PictureBox()
        Me.txtInterval = New System.Windows.Forms.TextBox()
        Me.lblCurrentLoggingInterval = New System.Windows.Forms.Label()
        Me.cmdEraseMemory = New System.Windows.Forms.Button()
        Me.cboCommPort = New System.Windows.Forms.ComboBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.lblCurrentExtraStatus = New System.Windows.Forms.Label()
        Me.lblCurrentDate = New System.Windows.Forms.Label()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.chkPromptToErase = New System.Windows.Forms.CheckBox()
        Me.pnlSettings = New System.Windows.Forms.Panel()
        Me.cmdCallHomeTest = New System.Windows.Forms.Button()
        Me.cmdUpload = New System.Windows.Forms.Button()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.ProgressBar1 = New System.Windows.Forms.ProgressBar()
        Me.lblEscape = New System.Windows.Forms.Label()
        Me.lblDL_PULSEandIndustrial = New System.Windows.Forms.Label()
        Me.pnlWelcome = New System.Windows.Forms.Panel()
        Me.lblDL_Industrial = New System.Windows.Forms.Label()
        Me.lblStatus = New System.Windows.Forms.Label()
        Me.picConnectWarning = New System.Windows.Forms.PictureBox()
        Me.SerialPort1 = New System.IO.Ports.SerialPort(Me.components)
        Me.pnlXML_Layouts = New System.Windows.Forms.Panel()
        Me.grdVehLayouts = New System.Windows.Forms.DataGridView()
        Me.Pos = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.VehicleID = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Layouts = New System.Windows.Forms.DataGridViewComboBoxColumn()
        Me.VehPos = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.UnitSN = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.UnitID = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.cboLayout5 = New System.Windows.Forms.ComboBox()
        Me.lblVehicleID5 = New System.Windows.Forms.Label()
        Me.lblVehPos5 = New System.Windows.Forms.Label()
        Me.cboLayout4 = New System.Windows.Forms.ComboBox()
        Me.lblVehicleID4 = New System.Windows.Forms.Label()
        Me.lblVehPos4 = New System.Windows.Forms.Label()
        Me.cboLayout3 = New System.Windows.Forms.ComboBox()
        Me.lblVehicleID3 = New System.Windows.Forms.Label()
        Me.lblVehPos3 = New System.Windows.Forms.Label()
        Me.cboLayout2 = New System.Windows.Forms.ComboBox()
        Me.lblVehicleID2 = New System.Windows.Forms.Label()
        Me.lblVehPos2 = New System.Windows.Forms.Label()
        Me.cboLayout1 = New System.Windows.Forms.ComboBox()
        Me.lblVehicleID1 = New System.Windows.Forms.Label()
        Me.lblVehPos1 = New System.Windows.Forms.Label()
        Me.btnXML_CancelImport = New System.Windows.Forms.Button()
        Me.btnXML_ApplyLayout = New System.Windows.Forms.Button()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.PictureBox1 = New System.Windows.Forms.PictureBox()
        CType(Me.picImport, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.mnuPicDownload.SuspendLayout()
        CType(Me.picDownload, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picContactUs, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picVisitUs, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picVMC, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picZenteNor, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picSettingsTab, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picDownloadTab, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.picBannerAd, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlSettings.SuspendLayout()
        Me.pnlWelcome.SuspendLayout()
        CType(Me.picConnectWarning, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pnlXML_Layouts.SuspendLayout()
        CType(Me.grdVehLayouts, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'cmdSetDate
        '
        Me.cmdSetDate.Location = New System.Drawing.Point(205, 75)
        Me.cmdSetDate.Name = "cmdSetDate"
        Me.cmdSetDate.Size = New System.Drawing.Size(112, 24)
        Me.cmdSetDate.TabIndex = 5
        Me.cmdSetDate.Text = "Sync &Date"
        Me.ToolTip1.SetToolTip(Me.cmdSetDate, "Synchronises the device with your system clock")
        Me.cmdSetDate.UseVisualStyleBackColor = True
        '
        'cmdSetLoggingInterval
        '
        Me.cmdSetLoggingInterval.Location = New System.Drawing.Point(205, 131)
        Me.cmdSetLoggingInterval.Name = "cmdSetLoggingInterval"
        Me.cmdSetLoggingInterval.Size = New System.Drawing.Size(112, 24)
        Me.cmdSetLoggingInterval.TabIndex = 7
        Me.cmdSetLoggingInterval.Text = "Set Logging &Interval"
        Me.ToolTip1.SetToolTip(Me.cmdSetLoggingInterval, "The determine how often the device logs readings")
        Me.cmdSetLoggingInterval.UseVisualStyleBackColor = True
        '
        'cmdToggleExtraStatus
        '
        Me.cmdToggleExtraStatus.Location = New System.Drawing.Point(205, 103)
        Me.cmdToggleExtraStatus.Name = "cmdToggleExtraStatus"
        Me.cmdToggleExtraStatus.Size = New System.Drawing.Size(112, 24)
        Me.cmdToggleExtraStatus.TabIndex = 6
        Me.cmdToggleExtraStatus.Text = "Toggle &Extra Status"
        Me.ToolTip1.SetToolTip(Me.cmdToggleExtraStatus, "When Extra Status is ON the device will log the RF strength and temperature with " & _
        "every pressure reading")
        Me.cmdToggleExtraStatus.UseVisualStyleBackColor = True
        '
        'cmdTest
        '
        Me.cmdTest.AutoSize = True
        Me.cmdTest.Location = New System.Drawing.Point(387, 18)
        Me.cmdTest.Name = "cmdTest"
        Me.cmdTest.Size = New System.Drawing.Size(46, 24)
        Me.cmdTest.TabIndex = 3
        Me.cmdTest.Text = "&Test"
        Me.ToolTip1.SetToolTip(Me.cmdTest, "Select a COM port and then click this button to verify if the PresurePro device w" & _
        "as found")
        Me.cmdTest.UseVisualStyleBackColor = True
        '
        'chkSyncDateAfterDownloadOrErase
        '
        Me.chkSyncDateAfterDownloadOrErase.AutoSize = True
        Me.chkSyncDateAfterDownloadOrErase.Checked = True
        Me.chkSyncDateAfterDownloadOrErase.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkSyncDateAfterDownloadOrErase.Location = New System.Drawing.Point(205, 209)
        Me.chkSyncDateAfterDownloadOrErase.Name = "chkSyncDateAfterDownloadOrErase"
        Me.chkSyncDateAfterDownloadOrErase.Size = New System.Drawing.Size(295, 18)
        Me.chkSyncDateAfterDownloadOrErase.TabIndex = 11
        Me.chkSyncDateAfterDownloadOrErase.Text = "Synchronize date after downloading or erasing memory"
        Me.ToolTip1.SetToolTip(Me.chkSyncDateAfterDownloadOrErase, "Synchronizes the device with your system clock")
        Me.chkSyncDateAfterDownloadOrErase.UseVisualStyleBackColor = True
        '
        'cmdAutoFind
        '
        Me.cmdAutoFind.AutoSize = True
        Me.cmdAutoFind.Location = New System.Drawing.Point(438, 18)
        Me.cmdAutoFind.Name = "cmdAutoFind"
        Me.cmdAutoFind.Size = New System.Drawing.Size(64, 24)
        Me.cmdAutoFind.TabIndex = 4
        Me.cmdAutoFind.Text = "&Auto Find"
        Me.ToolTip1.SetToolTip(Me.cmdAutoFind, "Select a COM port and then click this button to verify if the PresurePro device w" & _
        "as found")
        Me.cmdAutoFind.UseVisualStyleBackColor = True
        '
        'cboPressureUnit
        '
        Me.cboPressureUnit.FormattingEnabled = True
        Me.cboPressureUnit.Items.AddRange(New Object() {"PSI", "BAR"})
        Me.cboPressureUnit.Location = New System.Drawing.Point(264, 236)
        Me.cboPressureUnit.Name = "cboPressureUnit"
        Me.cboPressureUnit.Size = New System.Drawing.Size(46, 22)
        Me.cboPressureUnit.TabIndex = 12
        Me.ToolTip1.SetToolTip(Me.cboPressureUnit, "Choose the Pressure Unit to apply to exported data")
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.Location = New System.Drawing.Point(202, 239)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(59, 14)
        Me.Label3.TabIndex = 34
        Me.Label3.Text = "Pressure"
        Me.ToolTip1.SetToolTip(Me.Label3, "-")
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label5.Location = New System.Drawing.Point(466, 239)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(116, 14)
        Me.Label5.TabIndex = 36
        Me.Label5.Text = "High Pressure Alert"
        Me.ToolTip1.SetToolTip(Me.Label5, "Choose the High Pressure Alert level to apply to exported data. Ideally this shou" & _
        "ld match the setting used by your monitor.")
        '
        'cboAlarmHigh1
        '
        Me.cboAlarmHigh1.FormattingEnabled = True
        Me.cboAlarmHigh1.Items.AddRange(New Object() {"+10%", "+15%", "+19%", "+24%", "+28%", "+33%", "+40%", "+45%"})
        Me.cboAlarmHigh1.Location = New System.Drawing.Point(585, 236)
        Me.cboAlarmHigh1.Name = "cboAlarmHigh1"
        Me.cboAlarmHigh1.Size = New System.Drawing.Size(63, 22)
        Me.cboAlarmHigh1.TabIndex = 14
        Me.ToolTip1.SetToolTip(Me.cboAlarmHigh1, "Choose the High Pressure Alert level to apply to exported data. Ideally this shou" & _
        "ld match the setting used by your monitor.")
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label6.Location = New System.Drawing.Point(202, 50)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(126, 14)
        Me.Label6.TabIndex = 37
        Me.Label6.Text = "Communication Delay"
        Me.ToolTip1.SetToolTip(Me.Label6, "Number of milliseconds to wait between requesting a block of data from your devic" & _
        "e and processing the data stream. Default is 500 milliseconds (0.5 seconds)")
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(388, 50)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(65, 14)
        Me.Label7.TabIndex = 39
        Me.Label7.Text = "milliseconds"
        Me.ToolTip1.SetToolTip(Me.Label7, "Number of milliseconds to wait between requesting a block of data from your devic" & _
        "e and processing the data stream. Default is 500 milliseconds (0.5 seconds)")
        '
        'txtCommDelay
        '
        Me.txtCommDelay.Location = New System.Drawing.Point(334, 47)
        Me.txtCommDelay.MaxLength = 5
        Me.txtCommDelay.Name = "txtCommDelay"
        Me.txtCommDelay.Size = New System.Drawing.Size(47, 20)
        Me.txtCommDelay.TabIndex = 5
        Me.ToolTip1.SetToolTip(Me.txtCommDelay, "Number of milliseconds to wait between requesting a block of data from your devic" & _
        "e and processing the data stream. Default is 500 milliseconds (0.5 seconds)")
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label10.Location = New System.Drawing.Point(317, 239)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(41, 14)
        Me.Label10.TabIndex = 41
        Me.Label10.Text = "Temp."
        Me.ToolTip1.SetToolTip(Me.Label10, "Choose the Temperature Unit to apply to exported data")
        '
        'cboTempUnit
        '
        Me.cboTempUnit.FormattingEnabled = True
        Me.cboTempUnit.Items.AddRange(New Object() {"C", "F", "Convert F to C", "Convert C to F"})
        Me.cboTempUnit.Location = New System.Drawing.Point(361, 236)
        Me.cboTempUnit.Name = "cboTempUnit"
        Me.cboTempUnit.Size = New System.Drawing.Size(92, 22)
        Me.cboTempUnit.TabIndex = 13
        Me.ToolTip1.SetToolTip(Me.cboTempUnit, "Choose the Pressure Unit to apply to exported data")
        '
        'picImport
        '
        Me.picImport.ContextMenuStrip = Me.mnuPicDownload
        Me.picImport.Image = My.Resources.Resources.FileImport_blue
        Me.picImport.Location = New System.Drawing.Point(540, 384)
        Me.picImport.Name = "picImport"
        Me.picImport.Size = New System.Drawing.Size(133, 38)
        Me.picImport.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.picImport.TabIndex = 51
        Me.picImport.TabStop = False
        Me.ToolTip1.SetToolTip(Me.picImport, "Click here to import from an existing XML or AP3 data file")
        Me.picImport.Visible = False
        '
        'mnuPicDownload
        '
        Me.mnuPicDownload.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.mnuBrowseAP3File})
        Me.mnuPicDownload.Name = "mnuPicDownload"
        Me.mnuPicDownload.RenderMode = System.Windows.Forms.ToolStripRenderMode.Professional
        Me.mnuPicDownload.ShowImageMargin = False
        Me.mnuPicDownload.Size = New System.Drawing.Size(207, 26)
        '
        'mnuBrowseAP3File
        '
        Me.mnuBrowseAP3File.Name = "mnuBrowseAP3File"
        Me.mnuBrowseAP3File.Size = New System.Drawing.Size(206, 22)
        Me.mnuBrowseAP3File.Text = "Import existing AP3 data file..."
        '
        'picDownload
        '
        Me.picDownload.ContextMenuStrip = Me.mnuPicDownload
        Me.picDownload.Image = My.Resources.Resources.Download_blue
        Me.picDownload.Location = New System.Drawing.Point(684, 384)
        Me.picDownload.Name = "picDownload"
        Me.picDownload.Size = New System.Drawing.Size(134, 38)
        Me.picDownload.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.picDownload.TabIndex = 50
        Me.picDownload.TabStop = False
        Me.ToolTip1.SetToolTip(Me.picDownload, "Click here to start the download directly from your device. Right-click to import" & _
        " from an existing AP3 data file.")
        '
        'picContactUs
        '
        Me.picContactUs.Image = My.Resources.Resources.ContactUs_blue
        Me.picContactUs.Location = New System.Drawing.Point(156, 384)
        Me.picContactUs.Name = "picContactUs"
        Me.picContactUs.Size = New System.Drawing.Size(133, 38)
        Me.picContactUs.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.picContactUs.TabIndex = 49
        Me.picContactUs.TabStop = False
        Me.ToolTip1.SetToolTip(Me.picContactUs, "Click here to contact QUALALIA")
        '
        'picVisitUs
        '
        Me.picVisitUs.Image = My.Resources.Resources.VisitUs_blue
        Me.picVisitUs.Location = New System.Drawing.Point(12, 384)
        Me.picVisitUs.Name = "picVisitUs"
        Me.picVisitUs.Size = New System.Drawing.Size(133, 38)
        Me.picVisitUs.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.picVisitUs.TabIndex = 48
        Me.picVisitUs.TabStop = False
        Me.ToolTip1.SetToolTip(Me.picVisitUs, "Click here to visit the QUALALIA website")
        '
        'picVMC
        '
        Me.picVMC.Image = CType(resources.GetObject("picVMC.Image"), System.Drawing.Image)
        Me.picVMC.Location = New System.Drawing.Point(434, 385)
        Me.picVMC.Name = "picVMC"
        Me.picVMC.Size = New System.Drawing.Size(85, 34)
        Me.picVMC.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.picVMC.TabIndex = 47
        Me.picVMC.TabStop = False
        Me.ToolTip1.SetToolTip(Me.picVMC, "Click here to visit the QUALALIA website")
        '
        'picZenteNor
        '
        Me.picZenteNor.Image = CType(resources.GetObject("picZenteNor.Image"), System.Drawing.Image)
        Me.picZenteNor.Location = New System.Drawing.Point(311, 387)
        Me.picZenteNor.Name = "picZenteNor"
        Me.picZenteNor.Size = New System.Drawing.Size(108, 30)
        Me.picZenteNor.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.picZenteNor.TabIndex = 46
        Me.picZenteNor.TabStop = False
        Me.ToolTip1.SetToolTip(Me.picZenteNor, "Click here to visit the Advantage ZenteNor website")
        '
        'picSettingsTab
        '
        Me.picSettingsTab.BackColor = System.Drawing.Color.Transparent
        Me.picSettingsTab.ErrorImage = CType(resources.GetObject("picSettingsTab.ErrorImage"), System.Drawing.Image)
        Me.picSettingsTab.Image = CType(resources.GetObject("picSettingsTab.Image"), System.Drawing.Image)
        Me.picSettingsTab.Location = New System.Drawing.Point(708, 15)
        Me.picSettingsTab.Name = "picSettingsTab"
        Me.picSettingsTab.Size = New System.Drawing.Size(111, 35)
        Me.picSettingsTab.TabIndex = 44
        Me.picSettingsTab.TabStop = False
        Me.ToolTip1.SetToolTip(Me.picSettingsTab, "Click here to view settings")
        '
        'picDownloadTab
        '
        Me.picDownloadTab.BackColor = System.Drawing.Color.Transparent
        Me.picDownloadTab.ErrorImage = CType(resources.GetObject("picDownloadTab.ErrorImage"), System.Drawing.Image)
        Me.picDownloadTab.Image = CType(resources.GetObject("picDownloadTab.Image"), System.Drawing.Image)
        Me.picDownloadTab.Location = New System.Drawing.Point(591, 15)
        Me.picDownloadTab.Name = "picDownloadTab"
        Me.picDownloadTab.Size = New System.Drawing.Size(111, 35)
        Me.picDownloadTab.TabIndex = 43
        Me.picDownloadTab.TabStop = False
        Me.ToolTip1.SetToolTip(Me.picDownloadTab, "Click here for download information")
        '
        'picBannerAd
        '
        Me.picBannerAd.Image = CType(resources.GetObject("picBannerAd.Image"), System.Drawing.Image)
        Me.picBannerAd.Location = New System.Drawing.Point(8, 60)
        Me.picBannerAd.Name = "picBannerAd"
        Me.picBannerAd.Size = New System.Drawing.Size(125, 302)
        Me.picBannerAd.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.picBannerAd.TabIndex = 41
        Me.picBannerAd.TabStop = False
        Me.ToolTip1.SetToolTip(Me.picBannerAd, "Click to learn more")
        '
        'txtInterval
        '
        Me.txtInterval.Location = New System.Drawing.Point(329, 133)
        Me.txtInterval.Name = "txtInterval"
        Me.txtInterval.Size = New System.Drawing.Size(36, 20)
        Me.txtInterval.TabIndex = 8
        '
        'lblCurrentLoggingInterval
        '
        Me.lblCurrentLoggingInterval.AutoSize = True
        Me.lblCurrentLoggingInterval.Location = New System.Drawing.Point(372, 136)
        Me.lblCurrentLoggingInterval.Name = "lblCurrentLoggingInterval"
        Me.lblCurrentLoggingInterval.Size = New System.Drawing.Size(228, 14)
        Me.lblCurrentLoggingInterval.TabIndex = 19
        Me.lblCurrentLoggingInterval.Text = "0-99 minutes. Interval is currently <?> minutes"
        '
        'cmdEraseMemory
        '
        Me.cmdEraseMemory.Location = New System.Drawing.Point(205, 159)
        Me.cmdEraseMemory.Name = "cmdEraseMemory"
        Me.cmdEraseMemory.Size = New System.Drawing.Size(112, 24)
        Me.cmdEraseMemory.TabIndex = 9
        Me.cmdEraseMemory.Text = "Erase &Memory"
        Me.cmdEraseMemory.UseVisualStyleBackColor = True
        '
        'cboCommPort
        '
        Me.cboCommPort.FormattingEnabled = True
        Me.cboCommPort.Location = New System.Drawing.Point(269, 19)
        Me.cboCommPort.Name = "cboCommPort"
        Me.cboCommPort.Size = New System.Drawing.Size(112, 22)
        Me.cboCommPort.TabIndex = 2
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label4.Location = New System.Drawing.Point(202, 22)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(59, 14)
        Me.Label4.TabIndex = 25
        Me.Label4.Text = "COM Port"
        '
        'lblCurrentExtraStatus
        '
        Me.lblCurrentExtraStatus.AutoSize = True
        Me.lblCurrentExtraStatus.Location = New System.Drawing.Point(326, 108)
        Me.lblCurrentExtraStatus.Name = "lblCurrentExtraStatus"
        Me.lblCurrentExtraStatus.Size = New System.Drawing.Size(177, 14)
        Me.lblCurrentExtraStatus.TabIndex = 27
        Me.lblCurrentExtraStatus.Text = "Extra Status is currently <On/Off?>"
        '
        'lblCurrentDate
        '
        Me.lblCurrentDate.AutoSize = True
        Me.lblCurrentDate.Location = New System.Drawing.Point(326, 80)
        Me.lblCurrentDate.Name = "lblCurrentDate"
        Me.lblCurrentDate.Size = New System.Drawing.Size(234, 14)
        Me.lblCurrentDate.TabIndex = 28
        Me.lblCurrentDate.Text = "Date when at last connection was <date+time>"
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Font = New System.Drawing.Font("Verdana", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label8.ForeColor = System.Drawing.Color.Blue
        Me.Label8.Location = New System.Drawing.Point(16, 78)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(131, 16)
        Me.Label8.TabIndex = 29
        Me.Label8.Text = "Configure Device"
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Font = New System.Drawing.Font("Verdana", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label9.ForeColor = System.Drawing.Color.Blue
        Me.Label9.Location = New System.Drawing.Point(16, 20)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(154, 16)
        Me.Label9.TabIndex = 30
        Me.Label9.Text = "Connection Settings"
        '
        'chkPromptToErase
        '
        Me.chkPromptToErase.AutoSize = True
        Me.chkPromptToErase.Checked = True
        Me.chkPromptToErase.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chkPromptToErase.Location = New System.Drawing.Point(205, 187)
        Me.chkPromptToErase.Name = "chkPromptToErase"
        Me.chkPromptToErase.Size = New System.Drawing.Size(234, 18)
        Me.chkPromptToErase.TabIndex = 10
        Me.chkPromptToErase.Text = "Prompt to erase memory after downloading"
        Me.chkPromptToErase.UseVisualStyleBackColor = True
        '
        'pnlSettings
        '
        Me.pnlSettings.BackColor = System.Drawing.Color.Transparent
        Me.pnlSettings.Controls.Add(Me.cmdCallHomeTest)
        Me.pnlSettings.Controls.Add(Me.cmdUpload)
        Me.pnlSettings.Controls.Add(Me.Label10)
        Me.pnlSettings.Controls.Add(Me.cboTempUnit)
        Me.pnlSettings.Controls.Add(Me.Label7)
        Me.pnlSettings.Controls.Add(Me.txtCommDelay)
        Me.pnlSettings.Controls.Add(Me.Label6)
        Me.pnlSettings.Controls.Add(Me.Label5)
        Me.pnlSettings.Controls.Add(Me.cboAlarmHigh1)
        Me.pnlSettings.Controls.Add(Me.Label3)
        Me.pnlSettings.Controls.Add(Me.cboPressureUnit)
        Me.pnlSettings.Controls.Add(Me.Label2)
        Me.pnlSettings.Controls.Add(Me.cmdAutoFind)
        Me.pnlSettings.Controls.Add(Me.chkSyncDateAfterDownloadOrErase)
        Me.pnlSettings.Controls.Add(Me.chkPromptToErase)
        Me.pnlSettings.Controls.Add(Me.Label9)
        Me.pnlSettings.Controls.Add(Me.Label8)
        Me.pnlSettings.Controls.Add(Me.lblCurrentDate)
        Me.pnlSettings.Controls.Add(Me.lblCurrentExtraStatus)
        Me.pnlSettings.Controls.Add(Me.cmdTest)
        Me.pnlSettings.Controls.Add(Me.Label4)
        Me.pnlSettings.Controls.Add(Me.cboCommPort)
        Me.pnlSettings.Controls.Add(Me.cmdEraseMemory)
        Me.pnlSettings.Controls.Add(Me.cmdToggleExtraStatus)
        Me.pnlSettings.Controls.Add(Me.lblCurrentLoggingInterval)
        Me.pnlSettings.Controls.Add(Me.txtInterval)
        Me.pnlSettings.Controls.Add(Me.cmdSetLoggingInterval)
        Me.pnlSettings.Controls.Add(Me.cmdSetDate)
        Me.pnlSettings.Location = New System.Drawing.Point(151, 99)
        Me.pnlSettings.Margin = New System.Windows.Forms.Padding(0)
        Me.pnlSettings.Name = "pnlSettings"
        Me.pnlSettings.Size = New System.Drawing.Size(659, 268)
        Me.pnlSettings.TabIndex = 24
        Me.pnlSettings.Visible = False
        '
        'cmdCallHomeTest
        '
        Me.cmdCallHomeTest.Location = New System.Drawing.Point(58, 163)
        Me.cmdCallHomeTest.Name = "cmdCallHomeTest"
        Me.cmdCallHomeTest.Size = New System.Drawing.Size(112, 24)
        Me.cmdCallHomeTest.TabIndex = 42
        Me.cmdCallHomeTest.Text = "CallHome Test"
        Me.cmdCallHomeTest.UseVisualStyleBackColor = True
        Me.cmdCallHomeTest.Visible = False
        '
        'cmdUpload
        '
        Me.cmdUpload.Location = New System.Drawing.Point(61, 117)
        Me.cmdUpload.Name = "cmdUpload"
        Me.cmdUpload.Size = New System.Drawing.Size(112, 24)
        Me.cmdUpload.TabIndex = 31
        Me.cmdUpload.Text = "Upload"
        Me.cmdUpload.UseVisualStyleBackColor = True
        Me.cmdUpload.Visible = False
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Font = New System.Drawing.Font("Verdana", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.ForeColor = System.Drawing.Color.Blue
        Me.Label2.Location = New System.Drawing.Point(16, 237)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(138, 16)
        Me.Label2.TabIndex = 32
        Me.Label2.Text = "Reporting Options"
        '
        'ProgressBar1
        '
        Me.ProgressBar1.Location = New System.Drawing.Point(19, 223)
        Me.ProgressBar1.Name = "ProgressBar1"
        Me.ProgressBar1.Size = New System.Drawing.Size(620, 18)
        Me.ProgressBar1.Style = System.Windows.Forms.ProgressBarStyle.Continuous
        Me.ProgressBar1.TabIndex = 39
        Me.ProgressBar1.Visible = False
        '
        'lblEscape
        '
        Me.lblEscape.AutoSize = True
        Me.lblEscape.Location = New System.Drawing.Point(276, 244)
        Me.lblEscape.Name = "lblEscape"
        Me.lblEscape.Size = New System.Drawing.Size(107, 14)
        Me.lblEscape.TabIndex = 52
        Me.lblEscape.Text = "Press 'Esc' to cancel"
        Me.lblEscape.Visible = False
        '
        'lblDL_PULSEandIndustrial
        '
        Me.lblDL_PULSEandIndustrial.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblDL_PULSEandIndustrial.Location = New System.Drawing.Point(19, 18)
        Me.lblDL_PULSEandIndustrial.Name = "lblDL_PULSEandIndustrial"
        Me.lblDL_PULSEandIndustrial.Size = New System.Drawing.Size(620, 104)
        Me.lblDL_PULSEandIndustrial.TabIndex = 54
        Me.lblDL_PULSEandIndustrial.Text = resources.GetString("lblDL_PULSEandIndustrial.Text")
        Me.lblDL_PULSEandIndustrial.Visible = False
        '
        'pnlWelcome
        '
        Me.pnlWelcome.Controls.Add(Me.lblDL_Industrial)
        Me.pnlWelcome.Controls.Add(Me.lblStatus)
        Me.pnlWelcome.Controls.Add(Me.picConnectWarning)
        Me.pnlWelcome.Controls.Add(Me.lblEscape)
        Me.pnlWelcome.Controls.Add(Me.ProgressBar1)
        Me.pnlWelcome.Controls.Add(Me.lblDL_PULSEandIndustrial)
        Me.pnlWelcome.Location = New System.Drawing.Point(151, 99)
        Me.pnlWelcome.Name = "pnlWelcome"
        Me.pnlWelcome.Size = New System.Drawing.Size(659, 268)
        Me.pnlWelcome.TabIndex = 45
        '
        'lblDL_Industrial
        '
        Me.lblDL_Industrial.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblDL_Industrial.Location = New System.Drawing.Point(19, 82)
        Me.lblDL_Industrial.Name = "lblDL_Industrial"
        Me.lblDL_Industrial.Size = New System.Drawing.Size(620, 104)
        Me.lblDL_Industrial.TabIndex = 58
        Me.lblDL_Industrial.Text = resources.GetString("lblDL_Industrial.Text")
        '
        'lblStatus
        '
        Me.lblStatus.Location = New System.Drawing.Point(313, 206)
        Me.lblStatus.Name = "lblStatus"
        Me.lblStatus.Size = New System.Drawing.Size(326, 14)
        Me.lblStatus.TabIndex = 57
        Me.lblStatus.Text = "<current status>"
        Me.lblStatus.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        Me.lblStatus.Visible = False
        '
        'picConnectWarning
        '
        Me.picConnectWarning.Image = CType(resources.GetObject("picConnectWarning.Image"), System.Drawing.Image)
        Me.picConnectWarning.Location = New System.Drawing.Point(21, 135)
        Me.picConnectWarning.Name = "picConnectWarning"
        Me.picConnectWarning.Size = New System.Drawing.Size(581, 98)
        Me.picConnectWarning.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.picConnectWarning.TabIndex = 56
        Me.picConnectWarning.TabStop = False
        '
        'SerialPort1
        '
        Me.SerialPort1.BaudRate = 38400
        Me.SerialPort1.DtrEnable = True
        Me.SerialPort1.ReadBufferSize = 1024
        Me.SerialPort1.WriteBufferSize = 512
        '
        'pnlXML_Layouts
        '
        Me.pnlXML_Layouts.Controls.Add(Me.grdVehLayouts)
        Me.pnlXML_Layouts.Controls.Add(Me.cboLayout5)
        Me.pnlXML_Layouts.Controls.Add(Me.lblVehicleID5)
        Me.pnlXML_Layouts.Controls.Add(Me.lblVehPos5)
        Me.pnlXML_Layouts.Controls.Add(Me.cboLayout4)
        Me.pnlXML_Layouts.Controls.Add(Me.lblVehicleID4)
        Me.pnlXML_Layouts.Controls.Add(Me.lblVehPos4)
        Me.pnlXML_Layouts.Controls.Add(Me.cboLayout3)
        Me.pnlXML_Layouts.Controls.Add(Me.lblVehicleID3)
        Me.pnlXML_Layouts.Controls.Add(Me.lblVehPos3)
        Me.pnlXML_Layouts.Controls.Add(Me.cboLayout2)
        Me.pnlXML_Layouts.Controls.Add(Me.lblVehicleID2)
        Me.pnlXML_Layouts.Controls.Add(Me.lblVehPos2)
        Me.pnlXML_Layouts.Controls.Add(Me.cboLayout1)
        Me.pnlXML_Layouts.Controls.Add(Me.lblVehicleID1)
        Me.pnlXML_Layouts.Controls.Add(Me.lblVehPos1)
        Me.pnlXML_Layouts.Controls.Add(Me.btnXML_CancelImport)
        Me.pnlXML_Layouts.Controls.Add(Me.btnXML_ApplyLayout)
        Me.pnlXML_Layouts.Controls.Add(Me.Label12)
        Me.pnlXML_Layouts.Location = New System.Drawing.Point(144, 179)
        Me.pnlXML_Layouts.Name = "pnlXML_Layouts"
        Me.pnlXML_Layouts.Size = New System.Drawing.Size(659, 268)
        Me.pnlXML_Layouts.TabIndex = 59
        Me.pnlXML_Layouts.Visible = False
        '
        'grdVehLayouts
        '
        Me.grdVehLayouts.AllowUserToAddRows = False
        Me.grdVehLayouts.AllowUserToDeleteRows = False
        Me.grdVehLayouts.AllowUserToResizeRows = False
        Me.grdVehLayouts.BackgroundColor = System.Drawing.Color.White
        Me.grdVehLayouts.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        Me.grdVehLayouts.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.Pos, Me.VehicleID, Me.Layouts, Me.VehPos, Me.UnitSN, Me.UnitID})
        Me.grdVehLayouts.EnableHeadersVisualStyles = False
        Me.grdVehLayouts.Location = New System.Drawing.Point(19, 51)
        Me.grdVehLayouts.MultiSelect = False
        Me.grdVehLayouts.Name = "grdVehLayouts"
        Me.grdVehLayouts.RowHeadersVisible = False
        Me.grdVehLayouts.RowHeadersWidth = 20
        Me.grdVehLayouts.RowHeadersWidthSizeMode = System.Windows.Forms.DataGridViewRowHeadersWidthSizeMode.DisableResizing
        Me.grdVehLayouts.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.CellSelect
        Me.grdVehLayouts.Size = New System.Drawing.Size(442, 161)
        Me.grdVehLayouts.TabIndex = 75
        Me.grdVehLayouts.Visible = False
        '
        'Pos
        '
        Me.Pos.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.Pos.Frozen = True
        Me.Pos.HeaderText = "Unit Position"
        Me.Pos.Name = "Pos"
        Me.Pos.ReadOnly = True
        Me.Pos.Resizable = System.Windows.Forms.DataGridViewTriState.[False]
        Me.Pos.Width = 90
        '
        'VehicleID
        '
        Me.VehicleID.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.AllCells
        Me.VehicleID.HeaderText = "Unit ID"
        Me.VehicleID.Name = "VehicleID"
        Me.VehicleID.ReadOnly = True
        Me.VehicleID.Width = 62
        '
        'Layouts
        '
        Me.Layouts.AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
        Me.Layouts.HeaderText = "Wheel Configuration"
        Me.Layouts.Name = "Layouts"
        Me.Layouts.Resizable = System.Windows.Forms.DataGridViewTriState.[True]
        '
        'VehPos
        '
        Me.VehPos.HeaderText = "VehPos"
        Me.VehPos.Name = "VehPos"
        Me.VehPos.ReadOnly = True
        Me.VehPos.Visible = False
        '
        'UnitSN
        '
        Me.UnitSN.HeaderText = "UnitSN"
        Me.UnitSN.Name = "UnitSN"
        Me.UnitSN.ReadOnly = True
        Me.UnitSN.Visible = False
        '
        'UnitID
        '
        Me.UnitID.HeaderText = "UnitID"
        Me.UnitID.Name = "UnitID"
        Me.UnitID.ReadOnly = True
        Me.UnitID.Visible = False
        '
        'cboLayout5
        '
        Me.cboLayout5.Enabled = False
        Me.cboLayout5.FormattingEnabled = True
        Me.cboLayout5.Location = New System.Drawing.Point(281, 190)
        Me.cboLayout5.Name = "cboLayout5"
        Me.cboLayout5.Size = New System.Drawing.Size(121, 22)
        Me.cboLayout5.TabIndex = 74
        '
        'lblVehicleID5
        '
        Me.lblVehicleID5.AutoSize = True
        Me.lblVehicleID5.Enabled = False
        Me.lblVehicleID5.Location = New System.Drawing.Point(153, 194)
        Me.lblVehicleID5.Name = "lblVehicleID5"
        Me.lblVehicleID5.Size = New System.Drawing.Size(50, 14)
        Me.lblVehicleID5.TabIndex = 73
        Me.lblVehicleID5.Text = "<Veh ID>"
        '
        'lblVehPos5
        '
        Me.lblVehPos5.AutoSize = True
        Me.lblVehPos5.Enabled = False
        Me.lblVehPos5.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblVehPos5.Location = New System.Drawing.Point(65, 194)
        Me.lblVehPos5.Name = "lblVehPos5"
        Me.lblVehPos5.Size = New System.Drawing.Size(62, 14)
        Me.lblVehPos5.TabIndex = 72
        Me.lblVehPos5.Text = "Vehicle 5 :"
        '
        'cboLayout4
        '
        Me.cboLayout4.Enabled = False
        Me.cboLayout4.FormattingEnabled = True
        Me.cboLayout4.Location = New System.Drawing.Point(281, 162)
        Me.cboLayout4.Name = "cboLayout4"
        Me.cboLayout4.Size = New System.Drawing.Size(121, 22)
        Me.cboLayout4.TabIndex = 71
        '
        'lblVehicleID4
        '
        Me.lblVehicleID4.AutoSize = True
        Me.lblVehicleID4.Enabled = False
        Me.lblVehicleID4.Location = New System.Drawing.Point(153, 166)
        Me.lblVehicleID4.Name = "lblVehicleID4"
        Me.lblVehicleID4.Size = New System.Drawing.Size(50, 14)
        Me.lblVehicleID4.TabIndex = 70
        Me.lblVehicleID4.Text = "<Veh ID>"
        '
        'lblVehPos4
        '
        Me.lblVehPos4.AutoSize = True
        Me.lblVehPos4.Enabled = False
        Me.lblVehPos4.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblVehPos4.Location = New System.Drawing.Point(65, 166)
        Me.lblVehPos4.Name = "lblVehPos4"
        Me.lblVehPos4.Size = New System.Drawing.Size(62, 14)
        Me.lblVehPos4.TabIndex = 69
        Me.lblVehPos4.Text = "Vehicle 4 :"
        '
        'cboLayout3
        '
        Me.cboLayout3.Enabled = False
        Me.cboLayout3.FormattingEnabled = True
        Me.cboLayout3.Location = New System.Drawing.Point(281, 134)
        Me.cboLayout3.Name = "cboLayout3"
        Me.cboLayout3.Size = New System.Drawing.Size(121, 22)
        Me.cboLayout3.TabIndex = 68
        '
        'lblVehicleID3
        '
        Me.lblVehicleID3.AutoSize = True
        Me.lblVehicleID3.Enabled = False
        Me.lblVehicleID3.Location = New System.Drawing.Point(153, 138)
        Me.lblVehicleID3.Name = "lblVehicleID3"
        Me.lblVehicleID3.Size = New System.Drawing.Size(50, 14)
        Me.lblVehicleID3.TabIndex = 67
        Me.lblVehicleID3.Text = "<Veh ID>"
        '
        'lblVehPos3
        '
        Me.lblVehPos3.AutoSize = True
        Me.lblVehPos3.Enabled = False
        Me.lblVehPos3.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblVehPos3.Location = New System.Drawing.Point(65, 138)
        Me.lblVehPos3.Name = "lblVehPos3"
        Me.lblVehPos3.Size = New System.Drawing.Size(62, 14)
        Me.lblVehPos3.TabIndex = 66
        Me.lblVehPos3.Text = "Vehicle 3 :"
        '
        'cboLayout2
        '
        Me.cboLayout2.Enabled = False
        Me.cboLayout2.FormattingEnabled = True
        Me.cboLayout2.Location = New System.Drawing.Point(281, 106)
        Me.cboLayout2.Name = "cboLayout2"
        Me.cboLayout2.Size = New System.Drawing.Size(121, 22)
        Me.cboLayout2.TabIndex = 65
        '
        'lblVehicleID2
        '
        Me.lblVehicleID2.AutoSize = True
        Me.lblVehicleID2.Enabled = False
        Me.lblVehicleID2.Location = New System.Drawing.Point(153, 110)
        Me.lblVehicleID2.Name = "lblVehicleID2"
        Me.lblVehicleID2.Size = New System.Drawing.Size(50, 14)
        Me.lblVehicleID2.TabIndex = 64
        Me.lblVehicleID2.Text = "<Veh ID>"
        '
        'lblVehPos2
        '
        Me.lblVehPos2.AutoSize = True
        Me.lblVehPos2.Enabled = False
        Me.lblVehPos2.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblVehPos2.Location = New System.Drawing.Point(65, 110)
        Me.lblVehPos2.Name = "lblVehPos2"
        Me.lblVehPos2.Size = New System.Drawing.Size(62, 14)
        Me.lblVehPos2.TabIndex = 63
        Me.lblVehPos2.Text = "Vehicle 2 :"
        '
        'cboLayout1
        '
        Me.cboLayout1.FormattingEnabled = True
        Me.cboLayout1.Location = New System.Drawing.Point(281, 78)
        Me.cboLayout1.Name = "cboLayout1"
        Me.cboLayout1.Size = New System.Drawing.Size(121, 22)
        Me.cboLayout1.TabIndex = 62
        '
        'lblVehicleID1
        '
        Me.lblVehicleID1.AutoSize = True
        Me.lblVehicleID1.Location = New System.Drawing.Point(153, 82)
        Me.lblVehicleID1.Name = "lblVehicleID1"
        Me.lblVehicleID1.Size = New System.Drawing.Size(50, 14)
        Me.lblVehicleID1.TabIndex = 61
        Me.lblVehicleID1.Text = "<Veh ID>"
        '
        'lblVehPos1
        '
        Me.lblVehPos1.AutoSize = True
        Me.lblVehPos1.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblVehPos1.Location = New System.Drawing.Point(65, 82)
        Me.lblVehPos1.Name = "lblVehPos1"
        Me.lblVehPos1.Size = New System.Drawing.Size(62, 14)
        Me.lblVehPos1.TabIndex = 60
        Me.lblVehPos1.Text = "Vehicle 1 :"
        '
        'btnXML_CancelImport
        '
        Me.btnXML_CancelImport.Location = New System.Drawing.Point(475, 189)
        Me.btnXML_CancelImport.Name = "btnXML_CancelImport"
        Me.btnXML_CancelImport.Size = New System.Drawing.Size(71, 23)
        Me.btnXML_CancelImport.TabIndex = 57
        Me.btnXML_CancelImport.Text = "Cancel"
        Me.btnXML_CancelImport.UseVisualStyleBackColor = True
        '
        'btnXML_ApplyLayout
        '
        Me.btnXML_ApplyLayout.Location = New System.Drawing.Point(557, 189)
        Me.btnXML_ApplyLayout.Name = "btnXML_ApplyLayout"
        Me.btnXML_ApplyLayout.Size = New System.Drawing.Size(71, 23)
        Me.btnXML_ApplyLayout.TabIndex = 58
        Me.btnXML_ApplyLayout.Text = "Import"
        Me.btnXML_ApplyLayout.UseVisualStyleBackColor = True
        '
        'Label12
        '
        Me.Label12.AutoSize = True
        Me.Label12.Font = New System.Drawing.Font("Arial", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label12.Location = New System.Drawing.Point(19, 18)
        Me.Label12.Name = "Label12"
        Me.Label12.Size = New System.Drawing.Size(290, 16)
        Me.Label12.TabIndex = 54
        Me.Label12.Text = "Please select the correct vehicle layout(s) below."
        '
        'PictureBox1
        '
        Me.PictureBox1.Image = My.Resources.Resources.PressureAgent_Industrial
        Me.PictureBox1.Location = New System.Drawing.Point(0, 0)
        Me.PictureBox1.Name = "PictureBox1"
        Me.PictureBox1.Size = New System.Drawing.Size(835, 432)
        Me.PictureBox1.SizeMode = System.Windows.Forms.PictureBoxSizeMode.AutoSize
        Me.PictureBox1.TabIndex = 25
        Me.PictureBox1.TabStop = False
        '
        'frmMain
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 14.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.White
        Me.ClientSize = New System.Drawing.Size(829, 432)
        Me.Controls.Add(Me.picImport)
        Me.Controls.Add(Me.picDownload)
        Me.Controls.Add(Me.picContactUs)
        Me.Controls.Add(Me.picVisitUs)
        Me.Controls.Add(Me.picVMC)
        Me.Controls.Add(Me.picZenteNor)
        Me.Controls.Add(Me.picSettingsTab)
        Me.Controls.Add(Me.picDownloadTab)
        Me.Controls.Add(Me.picBannerAd)
        Me.Controls.Add(Me.pnlXML_Layouts)
        Me.Controls.Add(Me.pnlSettings)
        Me.Controls.Add(Me.PictureBox1)
        Me.Controls.Add(Me.pnlWelcome)
        Me.Cursor = System.Windows.Forms.Cursors.Default
        Me.Font = New System.Drawing.Font("Arial", 8.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.KeyPreview = True
        Me.Location = New System.Drawing.Point(3, 29)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmMain"
        Me.RightToLeft = System.Windows.Forms.RightToLeft.No
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "enTIRE PressureAgent"
        CType(Me.picImport, System.ComponentModel.ISupportInitialize).EndInit()
        Me.mnuPicDownload.ResumeLayout(False)
        CType(Me.picDownload, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picContactUs, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picVisitUs, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picVMC, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picZenteNor, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picSettingsTab, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picDownloadTab, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.picBannerAd, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlSettings.ResumeLayout(False)
        Me.pnlSettings.PerformLayout()
        Me.pnlWelcome.ResumeLayout(False)
        Me.pnlWelcome.PerformLayout()
        CType(Me.picConnectWarning, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pnlXML_Layouts.ResumeLayout(False)
        Me.pnlXML_Layouts.PerformLayout()
        CType(Me.grdVehLayouts, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.PictureBox1, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

End Class
