' Drives a wizard for connecting to a network switch over a serial port or TCP and then
' configuring it, uploading a configuration file to it or downloading one from it. The Back and
' Next buttons dispatch on the selected tab page, and each page's handlers choose the next page.
' Switch operations take a callback and report through ExceptionEventArgs. While they run, the
' output page shows Trace text. The shared switch field is created on a connection page and must
' exist before the action, manual and file pages use it.
Imports System.Net
Imports System.IO.Ports
Imports System.Text.RegularExpressions
Imports MivaNix

Public Class MainForm
    Private Shared ReadOnly nl As String = Environment.NewLine
    ''' <summary>
    ''' Set by each operation-completion callback, success or failure, so a later close skips the
    ''' exit confirmation.
    ''' </summary>
    Private closeForm As Boolean
    ''' <summary>
    ''' Created on the serial or Ethernet page's Next and disposed on Back from the output or action
    ''' page, so each connection attempt gets a fresh instance.
    ''' </summary>
    Private [switch] As Switch

    Public Sub New()
        ' The file listener uses a relative path, so the log lands in the current working
        ' directory. The text box listener has to wait until InitializeComponent has created the
        ' output control.
        Trace.Listeners.Add(New System.Diagnostics.TextWriterTraceListener("lwswitch2.log"))
        InitializeComponent()
        Trace.Listeners.Add(New TextBoxTraceListener(output))
        Me.Size = New Size(503, 410)
        ' Runs before any Switch is constructed, with this form passed in.
        MainThread.Initialize(Me)
    End Sub

    Private Sub MainForm_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' Once an operation has reported back, closing goes ahead without asking.
        If closeForm Then Return

        If MessageBox.Show(Me, "Are you sure you want to exit?", Me.Text, MessageBoxButtons.YesNo) <> Windows.Forms.DialogResult.Yes Then
            e.Cancel = True
        End If
    End Sub

#Region "Event handlers"
    Private Sub cancelButton_Click(sender As Object, e As EventArgs) Handles cancelButton.Click
        Me.Close()
    End Sub

    Private Sub backButton_Click(sender As Object, e As EventArgs) Handles backButton.Click
        ' The first page has nothing to go back to, so this branch does nothing.
        If pages.SelectedTab Is connectionTypePage Then
        ElseIf pages.SelectedTab Is serialConnectionPage Then
            serialConnectionPage_Back()
        ElseIf pages.SelectedTab Is ethernetConnectionPage Then
            ethernetConnectionPage_Back()
        ElseIf pages.SelectedTab Is actionChoicePage Then
            actionChoicePage_Back()
        ElseIf pages.SelectedTab Is manualConfigPage Then
            manualConfigPage_Back()
        ElseIf pages.SelectedTab Is configFilePage Then
            configFilePage_Back()
        ElseIf pages.SelectedTab Is outputPage Then
            outputPage_Back()
        End If
    End Sub

    Private Sub nextButton_Click(sender As Object, e As EventArgs) Handles nextButton.Click
        If pages.SelectedTab Is connectionTypePage Then
            connectionTypePage_Next()
        ElseIf pages.SelectedTab Is serialConnectionPage Then
            serialConnectionPage_Next()
        ElseIf pages.SelectedTab Is ethernetConnectionPage Then
            ethernetConnectionPage_Next()
        ElseIf pages.SelectedTab Is actionChoicePage Then
            actionChoicePage_Next()
        ElseIf pages.SelectedTab Is manualConfigPage Then
            manualConfigPage_Next()
        ElseIf pages.SelectedTab Is configFilePage Then
            configFilePage_Next()
        ElseIf pages.SelectedTab Is outputPage Then
            outputPage_Next()
        End If
    End Sub
#End Region

#Region "Connection type page"
    Private Sub connectionTypePage_Next()
        If serialConnection.Checked Then
            ' The port list is rebuilt from the ports present now, and the text from before the
            ' refresh is put back afterwards.
            Dim port = serialPorts.Text
            serialPorts.Items.Clear()
            serialPorts.Items.AddRange(SerialPort.GetPortNames())
            serialPorts.Text = port
            pages.SelectedTab = serialConnectionPage
        ElseIf ethernetConnection.Checked Then
            pages.SelectedTab = ethernetConnectionPage
        End If

        backButton.Enabled = True
    End Sub
#End Region

#Region "Serial connection page"
    Private Sub serialConnectionPage_Back()
        pages.SelectedTab = connectionTypePage
        backButton.Enabled = False
    End Sub

    Private Sub serialConnectionPage_Next()
        If serialPorts.SelectedItem Is Nothing Then
            MessageBox.Show(Me, "Please select a serial port.", "", _
                MessageBoxButtons.OK, MessageBoxIcon.Error)
        Else
            ' The serial path passes only an enable password. The Ethernet path also needs a
            ' telnet password.
            [switch] = New Switch(DirectCast(serialPorts.SelectedItem, String), enablePassword1.Text, AddressOf switch_Initialized)
            pages.SelectedTab = outputPage
            nextButton.Enabled = False
        End If
    End Sub
#End Region

#Region "Ethernet connection page"
    Private Sub ethernetConnectionPage_Back()
        pages.SelectedTab = connectionTypePage
        backButton.Enabled = False
    End Sub

    Private Sub ethernetConnectionPage_Next()
        ' Accepts dotted hostnames and dotted IPv4 text: 1 to 255 characters in total, and labels
        ' of up to 63 alphanumerics or hyphens that start and end alphanumeric, with an optional
        ' trailing dot. Because of \b, a hyphen must follow a letter or digit, so "sw-01.lan."
        ' passes and "a--b" fails.
        If Not System.Text.RegularExpressions.Regex.IsMatch( _
                hostname.Text, _
                "^(?=.{1,255}$)[0-9A-Za-z](?:(?:[0-9A-Za-z]|\b-){0,61}[0-9A-Za-z])?(?:\.[0-9A-Za-z](?:(?:[0-9A-Za-z]|\b-){0,61}[0-9A-Za-z])?)*\.?$") Then
            MessageBox.Show(Me, "Please enter a valid IP address or hostname.", "", _
                MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End If

        Dim port As UInt16

        ' UInt16 parsing limits the port to 0 through 65535 and rejects signs, blanks and larger
        ' values.
        If Not UInt16.TryParse(tcpPort.Text, port) Then
            MessageBox.Show(Me, "Please enter a valid TCP port number.", "", _
                MessageBoxButtons.OK, MessageBoxIcon.Error)
        Else
            [switch] = New Switch(hostname.Text, _
                port, _
                telnetPassword.Text, _
                enablePassword2.Text, _
                AddressOf switch_Initialized)
            pages.SelectedTab = outputPage
            nextButton.Enabled = False
        End If
    End Sub
#End Region

#Region "Output page"
    Private Sub outputPage_Back()
        ' The connection is torn down here. Going forward again builds a new Switch.
        [switch].Dispose()

        If serialConnection.Checked Then
            pages.SelectedTab = serialConnectionPage
        ElseIf ethernetConnection.Checked Then
            pages.SelectedTab = ethernetConnectionPage
        End If

        nextButton.Enabled = True
    End Sub

    ''' <summary>
    ''' On failure only the message is traced, and the wizard stays on the output page with Next
    ''' disabled, so Back is the way out. On success, capping trunkPorts at the port count keeps the
    ''' trunk split below in range.
    ''' </summary>
    Private Sub switch_Initialized(sender As Object, e As ExceptionEventArgs)
        If e.Exception IsNot Nothing Then
            Trace.Write(nl + nl + e.Exception.Message + nl + nl)
        Else
            trunkPorts.Maximum = [switch].Ports.Count
            pages.SelectedTab = actionChoicePage
            nextButton.Enabled = True
        End If
    End Sub
#End Region

#Region "Action choice page"
    Private Sub actionChoicePage_Back()
        [switch].Dispose()

        If serialConnection.Checked Then
            pages.SelectedTab = serialConnectionPage
        ElseIf ethernetConnection.Checked Then
            pages.SelectedTab = ethernetConnectionPage
        End If
    End Sub

    Private Sub actionChoicePage_Next()
        If manualConfig.Checked Then
            pages.SelectedTab = manualConfigPage
        ElseIf uploadConfig.Checked Then
            pages.SelectedTab = configFilePage
        ElseIf downloadConfig.Checked Then
            pages.SelectedTab = configFilePage
        End If
    End Sub
#End Region

#Region "Manual configuration page"
    Private Sub manualConfigPage_Back()
        pages.SelectedTab = actionChoicePage
    End Sub

    Private Sub manualConfigPage_Next()
        ' TryParse writes the parsed value straight into the switch's Address, and the next check
        ' does the same for Netmask.
        If Not IPAddress.TryParse(newAddress.Text, [switch].Address) Then
            MessageBox.Show("Please enter a valid IP address.", "", _
                MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End If

        If Not IPAddress.TryParse(newNetmask.Text, [switch].Netmask) Then
            MessageBox.Show("Please enter a valid subnet mask.", "", _
                MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End If

        ' The last trunkPorts.Value ports become trunks and all earlier ones access ports. With 24
        ' ports and a value of 2, indices 0 to 21 get access and 22 to 23 get trunk. A value of 0
        ' makes the second loop run from 24 to 23, which does nothing.
        For i = 0 To [switch].Ports.Count - Convert.ToInt32(trunkPorts.Value) - 1
            [switch].Ports(i).Mode = "access"
        Next

        For i = [switch].Ports.Count - Convert.ToInt32(trunkPorts.Value) To [switch].Ports.Count - 1
            [switch].Ports(i).Mode = "trunk"
        Next

        ' Configuration is reported through switch_Configured, and the output page shows its trace
        ' while it runs.
        [switch].Configure(AddressOf switch_Configured)
        pages.SelectedTab = outputPage
        nextButton.Enabled = False
    End Sub
#End Region

#Region "Configuration file page"
    Private Sub configFilePage_Back()
        pages.SelectedTab = actionChoicePage
    End Sub

    ''' <summary>
    ''' The path is handed to the switch as typed. Any error comes back through the callback's
    ''' exception.
    ''' </summary>
    Private Sub configFilePage_Next()
        If uploadConfig.Checked Then
            [switch].Upload(configPath.Text, AddressOf switch_Upload)
            pages.SelectedTab = outputPage
            nextButton.Enabled = False
        ElseIf downloadConfig.Checked Then
            [switch].Download(configPath.Text, AddressOf switch_Download)
            pages.SelectedTab = outputPage
            nextButton.Enabled = False
        End If
    End Sub

    ''' <summary>
    ''' An upload reads an existing file, a download writes one; the chosen path goes into
    ''' configPath.
    ''' </summary>
    Private Sub configBrowse_Click(sender As Object, e As EventArgs) Handles configBrowse.Click
        ' Both dialog types share the FileDialog base, so one Using block covers either one and
        ' disposes it.
        Using dialog As FileDialog = If(uploadConfig.Checked, New OpenFileDialog(), New SaveFileDialog())
            dialog.FileName = configPath.Text
            If dialog.ShowDialog(Me) = Windows.Forms.DialogResult.OK Then
                configPath.Text = dialog.FileName
            End If
        End Using
    End Sub

    ''' <summary>
    ''' On failure the full exception text is traced and Next stays disabled, leaving Cancel to
    ''' close. On success the buttons change to a single Finish, which reaches outputPage_Next.
    ''' </summary>
    Private Sub switch_Configured(sender As Object, e As ExceptionEventArgs)
        If e.Exception IsNot Nothing Then
            Trace.Write(nl + nl + e.Exception.ToString() + nl + nl)
        Else
            Trace.Write(nl + nl + "Switch configured successfully." + nl + nl)
            cancelButton.Enabled = False
            backButton.Enabled = False
            nextButton.Text = "Finish"
            nextButton.Enabled = True
        End If
        closeForm = True
    End Sub

    ''' <summary>
    ''' Follows the same completion pattern as switch_Configured, differing only in the success
    ''' message.
    ''' </summary>
    Private Sub switch_Download(sender As Object, e As ExceptionEventArgs)
        If e.Exception IsNot Nothing Then
            Trace.Write(nl + nl + e.Exception.ToString() + nl + nl)
        Else
            Trace.Write(nl + nl + "Switch configuration downloaded successfully." + nl + nl)
            cancelButton.Enabled = False
            backButton.Enabled = False
            nextButton.Text = "Finish"
            nextButton.Enabled = True
        End If
        closeForm = True
    End Sub

    ''' <summary>
    ''' Follows the same completion pattern as switch_Configured, differing only in the success
    ''' message.
    ''' </summary>
    Private Sub switch_Upload(sender As Object, e As ExceptionEventArgs)
        If e.Exception IsNot Nothing Then
            Trace.Write(nl + nl + e.Exception.ToString() + nl + nl)
        Else
            Trace.Write(nl + nl + "Switch configuration uploaded successfully." + nl + nl)
            cancelButton.Enabled = False
            backButton.Enabled = False
            nextButton.Text = "Finish"
            nextButton.Enabled = True
        End If
        closeForm = True
    End Sub
#End Region

    ''' <summary>
    ''' Next is enabled on this page only after a successful operation, which has already set
    ''' closeForm, so the close goes through without a prompt.
    ''' </summary>
    Private Sub outputPage_Next()
        Me.Close()
    End Sub

    Private Sub output_TextChanged(sender As Object, e As EventArgs) Handles output.TextChanged
        ' Moving the caret to the end and scrolling keeps the newest trace text in view as the
        ' listener appends to the box.
        output.Select(output.TextLength, 0)
        output.ScrollToCaret()
    End Sub
End Class
