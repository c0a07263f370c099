''' <summary>
''' Settings view of the plug-in: the screen size and the RDP options that the connect job reads
''' from HKEY_CURRENT_USER\Software\Ixrino\Plugins\RDP. It opens showing what is stored, and Save
''' sets rdp_screensize and the RDP_CONFIG_* flags and writes them all.
''' </summary>
Public Class RDP_Configure
    Inherits UserControl

    ''' <summary>
    ''' The path names the hive, as Registry.GetValue and SetValue need; the tests read the same
    ''' key.
    ''' </summary>
    Private Const RDP_KEY As String = "HKEY_CURRENT_USER\Software\Ixrino\Plugins\RDP"

    ''' <summary>
    ''' The controls are made when the instance is, before New runs, so InitializeComponent can lay
    ''' them out.
    ''' </summary>
    Private cboScreenSize As New ComboBox
    Private chkDrives As New CheckBox
    Private chkAudio As New CheckBox
    Private chkPorts As New CheckBox
    Private chkPrinters As New CheckBox
    Private chkThemes As New CheckBox
    Private chkWallpaper As New CheckBox
    Private chkConnectionBar As New CheckBox
    Private chkPinBar As New CheckBox
    Private chkConsole As New CheckBox
    Private WithEvents btnSave As New Button

    Public Sub New()
        InitializeComponent()

        Dim size As String = GetSetting("screenres")
        ' Only one of the four listed sizes is shown as stored; "never", Nothing or any other text
        ' falls back to 800,600.
        If cboScreenSize.Items.Contains(size) Then
            cboScreenSize.SelectedItem = size
        Else
            cboScreenSize.SelectedItem = "800,600"
        End If

        ' A value never stored reads "never", and shows unchecked.
        chkDrives.Checked = GetSetting("EnableDriveRedirection:i:") = "1"
        ' Audio is checked on "0", not "1", because the stored value is a mode and Save writes 0
        ' for playing the audio here.
        chkAudio.Checked = GetSetting("AudioRedirectionMode:i:") = "0"
        chkPorts.Checked = GetSetting("EnablePortRedirection:i:") = "1"
        chkPrinters.Checked = GetSetting("EnablePrinterRedirection:i:") = "1"
        chkThemes.Checked = GetSetting("disable themes:i:") = "1"
        chkWallpaper.Checked = GetSetting("disable wallpaper:i:") = "1"
        chkConnectionBar.Checked = GetSetting("BBarEnabled:i:") = "1"
        chkPinBar.Checked = GetSetting("BBarPinned:i:") = "1"
        chkConsole.Checked = GetSetting("ConnectToServerConsole:i:") = "1"
    End Sub

    Private Sub InitializeComponent()
        cboScreenSize.Name = "cboScreenSize"
        cboScreenSize.DropDownStyle = ComboBoxStyle.DropDownList
        cboScreenSize.Items.AddRange(New Object() {"800,600", "1024,768", "1280,1024", "Full Screen"})
        cboScreenSize.SetBounds(130, 12, 120, 21)

        Dim lblScreenSize As New Label
        lblScreenSize.Text = "Screen size"
        lblScreenSize.SetBounds(12, 15, 110, 18)
        Controls.Add(lblScreenSize)
        Controls.Add(cboScreenSize)

        AddOption(chkDrives, "Redirect local drives")
        AddOption(chkAudio, "Play remote audio on this computer")
        AddOption(chkPorts, "Redirect serial ports")
        AddOption(chkPrinters, "Redirect printers")
        AddOption(chkThemes, "Disable themes")
        AddOption(chkWallpaper, "Disable wallpaper")
        AddOption(chkConnectionBar, "Display the connection bar")
        AddOption(chkPinBar, "Pin the connection bar")
        AddOption(chkConsole, "Connect to the server console")

        btnSave.Name = "btnSave"
        btnSave.Text = "Save"
        btnSave.Image = My.Resources.FloppyDisk1
        btnSave.ImageAlign = ContentAlignment.MiddleLeft
        btnSave.SetBounds(12, 269, 90, 28)
        Controls.Add(btnSave)

        Me.Size = New Size(330, 310)
    End Sub

    ' Each option goes on a line of its own, below the screen size and the options before it.
    Private Sub AddOption(ByVal optionBox As CheckBox, ByVal text As String)
        optionBox.Text = text
        ' The label and the combo box are already added, so Controls.Count minus 2 counts the
        ' options placed before this one; for chkPorts the count is 4, giving y = 45 + 24 * 2 =
        ' 93.
        optionBox.SetBounds(12, 45 + 24 * (Controls.Count - 2), 300, 22)
        Controls.Add(optionBox)
    End Sub

    Private Function GetSetting(ByVal valueName As String) As String
        ' Registry.GetValue gives the "never" default when the key exists but lacks the value, and
        ' Nothing when the key itself is absent; neither matches "1" or "0" in New.
        Return CStr(Microsoft.Win32.Registry.GetValue(RDP_KEY, valueName, "never"))
    End Function

    Private Sub SetSetting(ByVal valueName As String, ByVal value As String)
        ' SetValue creates the key if it is missing and stores REG_SZ text, which GetSetting reads
        ' back as it was written.
        Microsoft.Win32.Registry.SetValue(RDP_KEY, valueName, value, Microsoft.Win32.RegistryValueKind.String)
    End Sub

    Private Sub btnSave_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnSave.Click
        ' The values in memory are updated before the registry, so both agree once Save has run.
        rdp_screensize = CStr(cboScreenSize.SelectedItem)
        RDP_CONFIG_redirect_drives = chkDrives.Checked
        RDP_CONFIG_redirect_audio = chkAudio.Checked
        RDP_CONFIG_redirect_ports = chkPorts.Checked
        RDP_CONFIG_redirect_printers = chkPrinters.Checked
        RDP_CONFIG_disable_themes = chkThemes.Checked
        RDP_CONFIG_disable_wallpaper = chkWallpaper.Checked
        RDP_CONFIG_display_connectionbar = chkConnectionBar.Checked
        RDP_CONFIG_pin_connectionbar = chkPinBar.Checked
        RDP_CONFIG_connect_console = chkConsole.Checked

        SetSetting("screenres", rdp_screensize)
        ' Every option is written on each Save, changed or not, so an unchecked box is stored as
        ' "0" rather than left absent.
        SetSetting("EnableDriveRedirection:i:", IIf(RDP_CONFIG_redirect_drives, "1", "0"))
        ' 0 plays the audio on this computer, 2 leaves it on the remote server.
        SetSetting("AudioRedirectionMode:i:", IIf(RDP_CONFIG_redirect_audio, "0", "2"))
        SetSetting("EnablePortRedirection:i:", IIf(RDP_CONFIG_redirect_ports, "1", "0"))
        SetSetting("EnablePrinterRedirection:i:", IIf(RDP_CONFIG_redirect_printers, "1", "0"))
        SetSetting("disable themes:i:", IIf(RDP_CONFIG_disable_themes, "1", "0"))
        SetSetting("disable wallpaper:i:", IIf(RDP_CONFIG_disable_wallpaper, "1", "0"))
        SetSetting("BBarEnabled:i:", IIf(RDP_CONFIG_display_connectionbar, "1", "0"))
        SetSetting("BBarPinned:i:", IIf(RDP_CONFIG_pin_connectionbar, "1", "0"))
        SetSetting("ConnectToServerConsole:i:", IIf(RDP_CONFIG_connect_console, "1", "0"))
    End Sub

End Class
