<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MainForm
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
        Me.nextButton = New System.Windows.Forms.Button
        Me.backButton = New System.Windows.Forms.Button
        Me.cancelButton = New System.Windows.Forms.Button
        Me.pages = New WizardControl
        Me.connectionTypePage = New System.Windows.Forms.TabPage
        Me.serialConnection = New System.Windows.Forms.RadioButton
        Me.ethernetConnection = New System.Windows.Forms.RadioButton
        Me.serialConnectionPage = New System.Windows.Forms.TabPage
        Me.enablePassword1 = New System.Windows.Forms.TextBox
        Me.serialPorts = New System.Windows.Forms.ComboBox
        Me.ethernetConnectionPage = New System.Windows.Forms.TabPage
        Me.enablePassword2 = New System.Windows.Forms.TextBox
        Me.hostname = New System.Windows.Forms.TextBox
        Me.tcpPort = New System.Windows.Forms.TextBox
        Me.telnetPassword = New System.Windows.Forms.TextBox
        Me.actionChoicePage = New System.Windows.Forms.TabPage
        Me.downloadConfig = New System.Windows.Forms.RadioButton
        Me.uploadConfig = New System.Windows.Forms.RadioButton
        Me.manualConfig = New System.Windows.Forms.RadioButton
        Me.manualConfigPage = New System.Windows.Forms.TabPage
        Me.trunkPorts = New System.Windows.Forms.NumericUpDown
        Me.newNetmask = New System.Windows.Forms.TextBox
        Me.newAddress = New System.Windows.Forms.TextBox
        Me.configFilePage = New System.Windows.Forms.TabPage
        Me.configPath = New System.Windows.Forms.TextBox
        Me.configBrowse = New System.Windows.Forms.Button
        Me.outputPage = New System.Windows.Forms.TabPage
        Me.output = New System.Windows.Forms.TextBox
        Me.switchPortPage = New System.Windows.Forms.TabPage
        Me.portMode = New System.Windows.Forms.ComboBox
        Me.portList = New System.Windows.Forms.ListBox
        Dim navPanel As System.Windows.Forms.Panel
        Dim banner As System.Windows.Forms.PictureBox
        Dim lightSpacer As System.Windows.Forms.Panel
        Dim daskSpacer As System.Windows.Forms.Panel
        Dim Label3 As System.Windows.Forms.Label
        Dim Label1 As System.Windows.Forms.Label
        Dim Label4 As System.Windows.Forms.Label
        Dim Label5 As System.Windows.Forms.Label
        Dim Label6 As System.Windows.Forms.Label
        Dim Label2 As System.Windows.Forms.Label
        Dim Label9 As System.Windows.Forms.Label
        Dim Label8 As System.Windows.Forms.Label
        Dim Label7 As System.Windows.Forms.Label
        navPanel = New System.Windows.Forms.Panel
        banner = New System.Windows.Forms.PictureBox
        lightSpacer = New System.Windows.Forms.Panel
        daskSpacer = New System.Windows.Forms.Panel
        Label3 = New System.Windows.Forms.Label
        Label1 = New System.Windows.Forms.Label
        Label4 = New System.Windows.Forms.Label
        Label5 = New System.Windows.Forms.Label
        Label6 = New System.Windows.Forms.Label
        Label2 = New System.Windows.Forms.Label
        Label9 = New System.Windows.Forms.Label
        Label8 = New System.Windows.Forms.Label
        Label7 = New System.Windows.Forms.Label
        navPanel.SuspendLayout()
        CType(banner, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.pages.SuspendLayout()
        Me.connectionTypePage.SuspendLayout()
        Me.serialConnectionPage.SuspendLayout()
        Me.ethernetConnectionPage.SuspendLayout()
        Me.actionChoicePage.SuspendLayout()
        Me.manualConfigPage.SuspendLayout()
        CType(Me.trunkPorts, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.configFilePage.SuspendLayout()
        Me.outputPage.SuspendLayout()
        Me.switchPortPage.SuspendLayout()
        Me.SuspendLayout()
        '
        'navPanel
        '
        navPanel.Controls.Add(Me.nextButton)
        navPanel.Controls.Add(Me.backButton)
        navPanel.Controls.Add(Me.cancelButton)
        navPanel.Dock = System.Windows.Forms.DockStyle.Bottom
        navPanel.Location = New System.Drawing.Point(0, 362)
        navPanel.Name = "navPanel"
        navPanel.Size = New System.Drawing.Size(505, 44)
        navPanel.TabIndex = 2
        '
        'nextButton
        '
        Me.nextButton.Location = New System.Drawing.Point(400, 10)
        Me.nextButton.Name = "nextButton"
        Me.nextButton.Size = New System.Drawing.Size(88, 24)
        Me.nextButton.TabIndex = 2
        Me.nextButton.Text = "&Next >"
        '
        'backButton
        '
        Me.backButton.Enabled = False
        Me.backButton.Location = New System.Drawing.Point(304, 10)
        Me.backButton.Name = "backButton"
        Me.backButton.Size = New System.Drawing.Size(88, 24)
        Me.backButton.TabIndex = 1
        Me.backButton.Text = "< &Back"
        Me.backButton.UseVisualStyleBackColor = True
        '
        'cancelButton
        '
        Me.cancelButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cancelButton.Location = New System.Drawing.Point(208, 10)
        Me.cancelButton.Name = "cancelButton"
        Me.cancelButton.Size = New System.Drawing.Size(88, 24)
        Me.cancelButton.TabIndex = 0
        Me.cancelButton.Text = "Cancel"
        Me.cancelButton.UseVisualStyleBackColor = True
        '
        'banner
        '
        banner.Dock = System.Windows.Forms.DockStyle.Top
        banner.Image = My.Resources.Resources.wizard
        banner.Location = New System.Drawing.Point(0, 0)
        banner.Name = "banner"
        banner.Size = New System.Drawing.Size(505, 69)
        banner.TabIndex = 5
        banner.TabStop = False
        '
        'lightSpacer
        '
        lightSpacer.BackColor = System.Drawing.SystemColors.ControlLightLight
        lightSpacer.Dock = System.Windows.Forms.DockStyle.Bottom
        lightSpacer.Location = New System.Drawing.Point(0, 361)
        lightSpacer.Name = "lightSpacer"
        lightSpacer.Size = New System.Drawing.Size(505, 1)
        lightSpacer.TabIndex = 6
        '
        'daskSpacer
        '
        daskSpacer.BackColor = System.Drawing.SystemColors.ControlDark
        daskSpacer.Dock = System.Windows.Forms.DockStyle.Bottom
        daskSpacer.Location = New System.Drawing.Point(0, 360)
        daskSpacer.Name = "daskSpacer"
        daskSpacer.Size = New System.Drawing.Size(505, 1)
        daskSpacer.TabIndex = 1
        '
        'Label3
        '
        Label3.AutoSize = True
        Label3.Location = New System.Drawing.Point(151, 112)
        Label3.Name = "Label3"
        Label3.Size = New System.Drawing.Size(58, 13)
        Label3.TabIndex = 6
        Label3.Text = "Port name:"
        '
        'Label1
        '
        Label1.AutoSize = True
        Label1.Location = New System.Drawing.Point(118, 139)
        Label1.Name = "Label1"
        Label1.Size = New System.Drawing.Size(91, 13)
        Label1.TabIndex = 9
        Label1.Text = "Enable password:"
        '
        'Label4
        '
        Label4.AutoSize = True
        Label4.Location = New System.Drawing.Point(103, 99)
        Label4.Name = "Label4"
        Label4.Size = New System.Drawing.Size(121, 13)
        Label4.TabIndex = 7
        Label4.Text = "IP address or hostname:"
        '
        'Label5
        '
        Label5.AutoSize = True
        Label5.Location = New System.Drawing.Point(136, 125)
        Label5.Name = "Label5"
        Label5.Size = New System.Drawing.Size(88, 13)
        Label5.TabIndex = 11
        Label5.Text = "Telnet password:"
        '
        'Label6
        '
        Label6.AutoSize = True
        Label6.Location = New System.Drawing.Point(133, 151)
        Label6.Name = "Label6"
        Label6.Size = New System.Drawing.Size(91, 13)
        Label6.TabIndex = 14
        Label6.Text = "Enable password:"
        '
        'Label2
        '
        Label2.AutoSize = True
        Label2.Location = New System.Drawing.Point(323, 99)
        Label2.Name = "Label2"
        Label2.Size = New System.Drawing.Size(29, 13)
        Label2.TabIndex = 4
        Label2.Text = "Port:"
        '
        'Label9
        '
        Label9.AutoSize = True
        Label9.Location = New System.Drawing.Point(185, 150)
        Label9.Name = "Label9"
        Label9.Size = New System.Drawing.Size(64, 13)
        Label9.TabIndex = 18
        Label9.Text = "Trunk ports:"
        '
        'Label8
        '
        Label8.AutoSize = True
        Label8.Location = New System.Drawing.Point(154, 125)
        Label8.Name = "Label8"
        Label8.Size = New System.Drawing.Size(95, 13)
        Label8.TabIndex = 1
        Label8.Text = "New subnet mask:"
        '
        'Label7
        '
        Label7.AutoSize = True
        Label7.Location = New System.Drawing.Point(164, 99)
        Label7.Name = "Label7"
        Label7.Size = New System.Drawing.Size(85, 13)
        Label7.TabIndex = 0
        Label7.Text = "New IP address:"
        '
        'pages
        '
        Me.pages.Controls.Add(Me.connectionTypePage)
        Me.pages.Controls.Add(Me.serialConnectionPage)
        Me.pages.Controls.Add(Me.ethernetConnectionPage)
        Me.pages.Controls.Add(Me.actionChoicePage)
        Me.pages.Controls.Add(Me.manualConfigPage)
        Me.pages.Controls.Add(Me.configFilePage)
        Me.pages.Controls.Add(Me.outputPage)
        Me.pages.Controls.Add(Me.switchPortPage)
        Me.pages.Dock = System.Windows.Forms.DockStyle.Fill
        Me.pages.Location = New System.Drawing.Point(0, 69)
        Me.pages.Name = "pages"
        Me.pages.SelectedIndex = 0
        Me.pages.Size = New System.Drawing.Size(505, 291)
        Me.pages.TabIndex = 0
        Me.pages.TabStop = False
        '
        'connectionTypePage
        '
        Me.connectionTypePage.Controls.Add(Me.serialConnection)
        Me.connectionTypePage.Controls.Add(Me.ethernetConnection)
        Me.connectionTypePage.Location = New System.Drawing.Point(4, 22)
        Me.connectionTypePage.Name = "connectionTypePage"
        Me.connectionTypePage.Padding = New System.Windows.Forms.Padding(3)
        Me.connectionTypePage.Size = New System.Drawing.Size(497, 265)
        Me.connectionTypePage.TabIndex = 0
        '
        'serialConnection
        '
        Me.serialConnection.AutoSize = True
        Me.serialConnection.Checked = True
        Me.serialConnection.Location = New System.Drawing.Point(142, 112)
        Me.serialConnection.Name = "serialConnection"
        Me.serialConnection.Size = New System.Drawing.Size(210, 17)
        Me.serialConnection.TabIndex = 0
        Me.serialConnection.TabStop = True
        Me.serialConnection.Text = "The switch is connected to a serial port"
        '
        'ethernetConnection
        '
        Me.ethernetConnection.AutoSize = True
        Me.ethernetConnection.Location = New System.Drawing.Point(142, 135)
        Me.ethernetConnection.Name = "ethernetConnection"
        Me.ethernetConnection.Size = New System.Drawing.Size(213, 17)
        Me.ethernetConnection.TabIndex = 1
        Me.ethernetConnection.TabStop = True
        Me.ethernetConnection.Text = "The switch is connected to the ethernet"
        Me.ethernetConnection.UseVisualStyleBackColor = True
        '
        'serialConnectionPage
        '
        Me.serialConnectionPage.Controls.Add(Me.enablePassword1)
        Me.serialConnectionPage.Controls.Add(Me.serialPorts)
        Me.serialConnectionPage.Controls.Add(Label3)
        Me.serialConnectionPage.Controls.Add(Label1)
        Me.serialConnectionPage.Location = New System.Drawing.Point(4, 22)
        Me.serialConnectionPage.Name = "serialConnectionPage"
        Me.serialConnectionPage.Padding = New System.Windows.Forms.Padding(3)
        Me.serialConnectionPage.Size = New System.Drawing.Size(497, 265)
        Me.serialConnectionPage.TabIndex = 1
        '
        'enablePassword1
        '
        Me.enablePassword1.Location = New System.Drawing.Point(215, 136)
        Me.enablePassword1.MaxLength = 25
        Me.enablePassword1.Name = "enablePassword1"
        Me.enablePassword1.Size = New System.Drawing.Size(164, 20)
        Me.enablePassword1.TabIndex = 1
        Me.enablePassword1.UseSystemPasswordChar = True
        '
        'serialPorts
        '
        Me.serialPorts.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.serialPorts.Location = New System.Drawing.Point(215, 109)
        Me.serialPorts.Name = "serialPorts"
        Me.serialPorts.Size = New System.Drawing.Size(164, 21)
        Me.serialPorts.TabIndex = 0
        '
        'ethernetConnectionPage
        '
        Me.ethernetConnectionPage.Controls.Add(Me.enablePassword2)
        Me.ethernetConnectionPage.Controls.Add(Label4)
        Me.ethernetConnectionPage.Controls.Add(Me.hostname)
        Me.ethernetConnectionPage.Controls.Add(Label5)
        Me.ethernetConnectionPage.Controls.Add(Label6)
        Me.ethernetConnectionPage.Controls.Add(Me.tcpPort)
        Me.ethernetConnectionPage.Controls.Add(Label2)
        Me.ethernetConnectionPage.Controls.Add(Me.telnetPassword)
        Me.ethernetConnectionPage.Location = New System.Drawing.Point(4, 22)
        Me.ethernetConnectionPage.Name = "ethernetConnectionPage"
        Me.ethernetConnectionPage.Padding = New System.Windows.Forms.Padding(3)
        Me.ethernetConnectionPage.Size = New System.Drawing.Size(497, 265)
        Me.ethernetConnectionPage.TabIndex = 2
        '
        'enablePassword2
        '
        Me.enablePassword2.Location = New System.Drawing.Point(230, 148)
        Me.enablePassword2.MaxLength = 25
        Me.enablePassword2.Name = "enablePassword2"
        Me.enablePassword2.Size = New System.Drawing.Size(164, 20)
        Me.enablePassword2.TabIndex = 2
        Me.enablePassword2.UseSystemPasswordChar = True
        '
        'hostname
        '
        Me.hostname.Location = New System.Drawing.Point(230, 96)
        Me.hostname.MaxLength = 255
        Me.hostname.Name = "hostname"
        Me.hostname.Size = New System.Drawing.Size(87, 20)
        Me.hostname.TabIndex = 0
        '
        'tcpPort
        '
        Me.tcpPort.Location = New System.Drawing.Point(358, 96)
        Me.tcpPort.MaxLength = 5
        Me.tcpPort.Name = "tcpPort"
        Me.tcpPort.Size = New System.Drawing.Size(36, 20)
        Me.tcpPort.TabIndex = 3
        Me.tcpPort.Text = "23"
        '
        'telnetPassword
        '
        Me.telnetPassword.Location = New System.Drawing.Point(230, 122)
        Me.telnetPassword.MaxLength = 25
        Me.telnetPassword.Name = "telnetPassword"
        Me.telnetPassword.Size = New System.Drawing.Size(164, 20)
        Me.telnetPassword.TabIndex = 1
        Me.telnetPassword.UseSystemPasswordChar = True
        '
        'actionChoicePage
        '
        Me.actionChoicePage.Controls.Add(Me.downloadConfig)
        Me.actionChoicePage.Controls.Add(Me.uploadConfig)
        Me.actionChoicePage.Controls.Add(Me.manualConfig)
        Me.actionChoicePage.Location = New System.Drawing.Point(4, 22)
        Me.actionChoicePage.Name = "actionChoicePage"
        Me.actionChoicePage.Padding = New System.Windows.Forms.Padding(3)
        Me.actionChoicePage.Size = New System.Drawing.Size(497, 265)
        Me.actionChoicePage.TabIndex = 3
        '
        'downloadConfig
        '
        Me.downloadConfig.AutoSize = True
        Me.downloadConfig.Location = New System.Drawing.Point(157, 147)
        Me.downloadConfig.Name = "downloadConfig"
        Me.downloadConfig.Size = New System.Drawing.Size(174, 17)
        Me.downloadConfig.TabIndex = 2
        Me.downloadConfig.TabStop = True
        Me.downloadConfig.Text = "Download configuration to a file"
        Me.downloadConfig.UseVisualStyleBackColor = True
        '
        'uploadConfig
        '
        Me.uploadConfig.AutoSize = True
        Me.uploadConfig.Location = New System.Drawing.Point(157, 124)
        Me.uploadConfig.Name = "uploadConfig"
        Me.uploadConfig.Size = New System.Drawing.Size(171, 17)
        Me.uploadConfig.TabIndex = 1
        Me.uploadConfig.Text = "Upload configuration from a file"
        Me.uploadConfig.UseVisualStyleBackColor = True
        '
        'manualConfig
        '
        Me.manualConfig.AutoSize = True
        Me.manualConfig.Checked = True
        Me.manualConfig.Location = New System.Drawing.Point(157, 101)
        Me.manualConfig.Name = "manualConfig"
        Me.manualConfig.Size = New System.Drawing.Size(182, 17)
        Me.manualConfig.TabIndex = 0
        Me.manualConfig.TabStop = True
        Me.manualConfig.Text = "Configure the switch from scratch"
        Me.manualConfig.UseVisualStyleBackColor = True
        '
        'manualConfigPage
        '
        Me.manualConfigPage.Controls.Add(Label9)
        Me.manualConfigPage.Controls.Add(Me.trunkPorts)
        Me.manualConfigPage.Controls.Add(Me.newNetmask)
        Me.manualConfigPage.Controls.Add(Label8)
        Me.manualConfigPage.Controls.Add(Me.newAddress)
        Me.manualConfigPage.Controls.Add(Label7)
        Me.manualConfigPage.Location = New System.Drawing.Point(4, 22)
        Me.manualConfigPage.Name = "manualConfigPage"
        Me.manualConfigPage.Padding = New System.Windows.Forms.Padding(3)
        Me.manualConfigPage.Size = New System.Drawing.Size(497, 265)
        Me.manualConfigPage.TabIndex = 4
        '
        'trunkPorts
        '
        Me.trunkPorts.Location = New System.Drawing.Point(255, 148)
        Me.trunkPorts.Maximum = New Decimal(New Integer() {8, 0, 0, 0})
        Me.trunkPorts.Name = "trunkPorts"
        Me.trunkPorts.Size = New System.Drawing.Size(87, 20)
        Me.trunkPorts.TabIndex = 17
        '
        'newNetmask
        '
        Me.newNetmask.Location = New System.Drawing.Point(255, 122)
        Me.newNetmask.Name = "newNetmask"
        Me.newNetmask.Size = New System.Drawing.Size(87, 20)
        Me.newNetmask.TabIndex = 16
        '
        'newAddress
        '
        Me.newAddress.Location = New System.Drawing.Point(255, 96)
        Me.newAddress.Name = "newAddress"
        Me.newAddress.Size = New System.Drawing.Size(87, 20)
        Me.newAddress.TabIndex = 15
        '
        'configFilePage
        '
        Me.configFilePage.Controls.Add(Me.configPath)
        Me.configFilePage.Controls.Add(Me.configBrowse)
        Me.configFilePage.Location = New System.Drawing.Point(4, 22)
        Me.configFilePage.Name = "configFilePage"
        Me.configFilePage.Padding = New System.Windows.Forms.Padding(3)
        Me.configFilePage.Size = New System.Drawing.Size(497, 265)
        Me.configFilePage.TabIndex = 5
        '
        'configPath
        '
        Me.configPath.Location = New System.Drawing.Point(6, 123)
        Me.configPath.MaxLength = 260
        Me.configPath.Name = "configPath"
        Me.configPath.Size = New System.Drawing.Size(391, 20)
        Me.configPath.TabIndex = 6
        '
        'configBrowse
        '
        Me.configBrowse.Location = New System.Drawing.Point(403, 120)
        Me.configBrowse.Name = "configBrowse"
        Me.configBrowse.Size = New System.Drawing.Size(88, 24)
        Me.configBrowse.TabIndex = 5
        Me.configBrowse.Text = "Browse..."
        Me.configBrowse.UseVisualStyleBackColor = True
        '
        'outputPage
        '
        Me.outputPage.Controls.Add(Me.output)
        Me.outputPage.Location = New System.Drawing.Point(4, 22)
        Me.outputPage.Name = "outputPage"
        Me.outputPage.Padding = New System.Windows.Forms.Padding(3)
        Me.outputPage.Size = New System.Drawing.Size(497, 265)
        Me.outputPage.TabIndex = 6
        '
        'output
        '
        Me.output.BackColor = System.Drawing.SystemColors.Window
        Me.output.Dock = System.Windows.Forms.DockStyle.Fill
        Me.output.Font = New System.Drawing.Font("Courier New", 10.0!)
        Me.output.Location = New System.Drawing.Point(3, 3)
        Me.output.MaxLength = 2147483647
        Me.output.Multiline = True
        Me.output.Name = "output"
        Me.output.ReadOnly = True
        Me.output.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.output.Size = New System.Drawing.Size(491, 259)
        Me.output.TabIndex = 6
        '
        'switchPortPage
        '
        Me.switchPortPage.Controls.Add(Me.portMode)
        Me.switchPortPage.Controls.Add(Me.portList)
        Me.switchPortPage.Location = New System.Drawing.Point(4, 22)
        Me.switchPortPage.Name = "switchPortPage"
        Me.switchPortPage.Padding = New System.Windows.Forms.Padding(3)
        Me.switchPortPage.Size = New System.Drawing.Size(497, 265)
        Me.switchPortPage.TabIndex = 7
        '
        'portMode
        '
        Me.portMode.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.portMode.Items.AddRange(New Object() {"Access", "Trunk Cisco Catalyst", "Trunk Allied Telesyn"})
        Me.portMode.Location = New System.Drawing.Point(59, 48)
        Me.portMode.Name = "portMode"
        Me.portMode.Size = New System.Drawing.Size(121, 21)
        Me.portMode.TabIndex = 1
        Me.portMode.Visible = False
        '
        'portList
        '
        Me.portList.DrawMode = System.Windows.Forms.DrawMode.OwnerDrawFixed
        Me.portList.FormattingEnabled = True
        Me.portList.IntegralHeight = False
        Me.portList.ItemHeight = 21
        Me.portList.Location = New System.Drawing.Point(82, 93)
        Me.portList.Name = "portList"
        Me.portList.ScrollAlwaysVisible = True
        Me.portList.Size = New System.Drawing.Size(321, 154)
        Me.portList.TabIndex = 0
        '
        'MainForm
        '
        Me.AcceptButton = Me.nextButton
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(505, 406)
        Me.Controls.Add(Me.pages)
        Me.Controls.Add(daskSpacer)
        Me.Controls.Add(lightSpacer)
        Me.Controls.Add(banner)
        Me.Controls.Add(navPanel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Name = "MainForm"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "LiveWire Switch Wizard"
        navPanel.ResumeLayout(False)
        CType(banner, System.ComponentModel.ISupportInitialize).EndInit()
        Me.pages.ResumeLayout(False)
        Me.connectionTypePage.ResumeLayout(False)
        Me.connectionTypePage.PerformLayout()
        Me.serialConnectionPage.ResumeLayout(False)
        Me.serialConnectionPage.PerformLayout()
        Me.ethernetConnectionPage.ResumeLayout(False)
        Me.ethernetConnectionPage.PerformLayout()
        Me.actionChoicePage.ResumeLayout(False)
        Me.actionChoicePage.PerformLayout()
        Me.manualConfigPage.ResumeLayout(False)
        Me.manualConfigPage.PerformLayout()
        CType(Me.trunkPorts, System.ComponentModel.ISupportInitialize).EndInit()
        Me.configFilePage.ResumeLayout(False)
        Me.configFilePage.PerformLayout()
        Me.outputPage.ResumeLayout(False)
        Me.outputPage.PerformLayout()
        Me.switchPortPage.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Private WithEvents nextButton As System.Windows.Forms.Button
    Private WithEvents backButton As System.Windows.Forms.Button
    Private WithEvents cancelButton As System.Windows.Forms.Button
    Private WithEvents serialPorts As System.Windows.Forms.ComboBox
    Private WithEvents portMode As System.Windows.Forms.ComboBox
    Private WithEvents portList As System.Windows.Forms.ListBox
    Private WithEvents ethernetConnection As System.Windows.Forms.RadioButton
    Private WithEvents serialConnection As System.Windows.Forms.RadioButton
    Private WithEvents tcpPort As System.Windows.Forms.TextBox
    Private WithEvents hostname As System.Windows.Forms.TextBox
    Private WithEvents enablePassword2 As System.Windows.Forms.TextBox
    Private WithEvents telnetPassword As System.Windows.Forms.TextBox
    Private WithEvents enablePassword1 As System.Windows.Forms.TextBox
    Private WithEvents output As System.Windows.Forms.TextBox
    Private WithEvents newNetmask As System.Windows.Forms.TextBox
    Private WithEvents newAddress As System.Windows.Forms.TextBox
    Private WithEvents configPath As System.Windows.Forms.TextBox
    Private WithEvents configBrowse As System.Windows.Forms.Button
    Private WithEvents pages As WizardControl
    Private WithEvents uploadConfig As System.Windows.Forms.RadioButton
    Private WithEvents manualConfig As System.Windows.Forms.RadioButton
    Private WithEvents downloadConfig As System.Windows.Forms.RadioButton
    Private WithEvents connectionTypePage As System.Windows.Forms.TabPage
    Private WithEvents serialConnectionPage As System.Windows.Forms.TabPage
    Private WithEvents ethernetConnectionPage As System.Windows.Forms.TabPage
    Private WithEvents actionChoicePage As System.Windows.Forms.TabPage
    Private WithEvents manualConfigPage As System.Windows.Forms.TabPage
    Private WithEvents trunkPorts As System.Windows.Forms.NumericUpDown
    Private WithEvents configFilePage As System.Windows.Forms.TabPage
    Private WithEvents outputPage As System.Windows.Forms.TabPage
    Private WithEvents switchPortPage As System.Windows.Forms.TabPage

End Class
