''' <summary>
''' Drives the plug-in as the vSphere Client does: Load on the stand-in client, then the
''' extensions that it registered. Run with HOME set to a fresh folder and stubs/ on PATH.
''' </summary>
Public Class PluginTests

    ''' <summary>
    ''' The same key the settings view reads and writes, so tests can store values before Load and
    ''' check what Save wrote.
    ''' </summary>
    Private Const RDP_KEY As String = "HKEY_CURRENT_USER\Software\Ixrino\Plugins\RDP"
    Private Const FIRST_URL As String = "https://localhost/sdk"
    ''' <summary>
    ''' The fixture clears the IxrinoRDP folder and mstsc.log under this folder, and Connect reads
    ''' both from here.
    ''' </summary>
    Private ReadOnly home As String = Environment.GetFolderPath(Environment.SpecialFolder.Personal)
    Private ReadOnly app As New VIApp
    ''' <summary>
    ''' Written on the client thread and read on the test thread only after that thread has ended or
    ''' the wait has run out.
    ''' </summary>
    Private clientFailure As Exception

    Public Sub New()
        ' Each test starts with no stored settings, no .rdp folder and no log; DeleteSubKeyTree
        ' with False and File.Delete both pass quietly when there is nothing to delete.
        Microsoft.Win32.Registry.CurrentUser.DeleteSubKeyTree("Software\Ixrino", False)
        If Directory.Exists(Path.Combine(home, "IxrinoRDP")) Then Directory.Delete(Path.Combine(home, "IxrinoRDP"), True)
        File.Delete(Path.Combine(home, "mstsc.log"))

        ' Two servers, but only the first holds machines; the Load test checks that the plug-in's
        ' connection takes this first one.
        For Each url As String In {FIRST_URL, "https://localhost:8443/sdk"}
            Dim server As New ServerInfo With {.ServiceUrl = url}
            ' A cookie value built from the URL shows which server's session the plug-in took.
            server.UserSession.SessionCookie = New System.Net.Cookie("vmware_soap_session", "session-" & url, "/", "localhost")
            server.ServiceInstance.ServerUuid = "uuid-" & url
            app.ServerList.Add(server)
            VimApi.VimService.Servers(url) = New List(Of VimApi.ObjectContent)
        Next
        ' vm-off has no guest address, for the error path.
        For Each vm As String() In {New String() {"vm-1", "127.0.0.11"}, New String() {"vm-2", "127.0.0.12"}, New String() {"vm-off", Nothing}}
            VimApi.VimService.Servers(FIRST_URL).Add(New VimApi.ObjectContent With {
                .obj = New VimApi.ManagedObjectReference With {.Value = vm(0), .type = "VirtualMachine"},
                .propSet = {New VimApi.DynamicProperty With {.name = "config", .val = New VimApi.VirtualMachineConfigInfo},
                            New VimApi.DynamicProperty With {.name = "guest", .val = New VimApi.GuestInfo With {.ipAddress = vm(1)}}}})
        Next
    End Sub

    ''' <summary>Selects the VM and opens the menu; returns its "Connect via RDP" item.</summary>
    Private Function ConnectItemFor(ByVal vmId As String) As ToolStripMenuItem
        ' Single throws if the plug-in added no menu extension here, or more than one.
        Dim menu As ClientExtension = app.Extensions(Menus.Inventory.VirtualMachine).Single()
        ' The context is set before Activate, as the example host does on selection and menu
        ' opening.
        menu.SetContext(New ManagedObjectReference With {.Id = vmId, .ServerUuid = app.ServerList(0).ServiceInstance.ServerUuid})
        menu.Activate()
        Return DirectCast(menu.Content, ToolStripMenuItem)
    End Function

    ''' <summary>Clicks "Connect via RDP" for the VM; returns the .rdp file and the client's log line.</summary>
    Private Function Connect(ByVal vmId As String, ByVal address As String) As String()
        ' PATH is split on ':', so this holds on Unix-style paths; it fails at once here rather
        ' than after the 20 s wait below.
        Assert.True(Environment.GetEnvironmentVariable("PATH").Split(":"c).Any(Function(d) File.Exists(Path.Combine(d, "mstsc.exe"))), "stubs/ must be on PATH")
        ConnectItemFor(vmId).PerformClick()

        Dim log As String = Path.Combine(home, "mstsc.log")
        Dim deadline As Date = Date.Now.AddSeconds(20)
        ' The client is a separate process, so the log is polled every 100 ms for up to 20 s; if
        ' nothing arrives the reads below throw FileNotFoundException.
        While Not (File.Exists(log) AndAlso File.ReadAllText(log).Contains(address)) AndAlso Date.Now < deadline
            Threading.Thread.Sleep(100)
        End While
        Return {File.ReadAllText(Path.Combine(home, "IxrinoRDP", address & ".rdp")), File.ReadAllText(log).Trim()}
    End Function

    ''' <summary>
    ''' Does the client's part on a thread of its own, for a MessageBox never returns here; what it
    ''' throws is kept in clientFailure.
    ''' </summary>
    Private Function StartClientThread(ByVal clientPart As Action) As Threading.Thread
        ' A background thread does not keep the process alive, so a box left open cannot hang the
        ' run.
        Dim client As New Threading.Thread(
            Sub()
                Try
                    clientPart()
                Catch ex As Exception
                    ' An exception escaping a thread would end the whole process; it is kept here
                    ' for the test to assert on.
                    clientFailure = ex
                End Try
            End Sub) With {.IsBackground = True}
        client.Start()
        Return client
    End Function

    Private Function OpenSettingsView() As RDP_Configure
        Dim view As ClientExtension = app.Extensions(Views.Home.Applications).Single()
        view.Activate()
        Return DirectCast(view.Content, RDP_Configure)
    End Function

    Private Shared Function CheckBoxOf(ByVal settings As RDP_Configure, ByVal text As String) As CheckBox
        Return settings.Controls.OfType(Of CheckBox)().Single(Function(c) c.Text = text)
    End Function

    <Fact>
    Public Sub Load_RegistersMenuAndSettingsView_AndOpensSessionOnFirstServer()
        ' Load with no app throws a plain Exception with exactly this message.
        Assert.Equal("Plugin.Load() viApp is null. Failing load!", Assert.Throws(Of Exception)(Sub() Call New Plugin2().Load(Nothing)).Message)

        ' Each test loads a fresh plug-in into its own app, since xUnit makes a new PluginTests
        ' for every test.
        Call New Plugin2().Load(app)

        Dim menu As ClientExtension = app.Extensions(Menus.Inventory.VirtualMachine).Single()
        Assert.Equal("Connect via RDP", menu.Name)
        Assert.Equal("rdpconnect", menu.Id)
        Assert.Equal(InventoryStyles.VmHostFolderView, DirectCast(menu.DisplayConstraints.Single(), InventoryDisplayConstraint).DisplayStyles.Single())

        Dim view As ClientExtension = app.Extensions(Views.Home.Applications).Single()
        Assert.NotNull(view.Image)
        Assert.NotNull(view.SmallImage)
        Assert.Contains(New KeyValuePair(Of String, Object)(Views.Home.Customization.MULTI_VC_AWARE, False), view.Customizations)

        ' The connection goes to the first server in the list and carries that server's session
        ' cookie.
        Assert.Equal(FIRST_URL, vc_functions.VCConnection.Url)
        Assert.Equal("session-" & FIRST_URL, vc_functions.VCConnection.CookieContainer.GetCookies(New Uri(FIRST_URL))("vmware_soap_session").Value)
    End Sub

    <Fact>
    Public Sub Connect_WithNothingSaved_WritesRdpFileAndStartsClientAt800x600()
        Call New Plugin2().Load(app)

        Dim result As String() = Connect("vm-2", "127.0.0.12")

        ' With nothing saved the .rdp file holds only the address line, and the client opens at
        ' 800 by 600.
        Assert.Equal("full address:s:127.0.0.12" & vbCrLf, result(0))
        Assert.Equal("mstsc: would open 127.0.0.12 /w:800 /h:600", result(1))
    End Sub

    <Fact>
    Public Sub Connect_ToVmWithoutGuestAddress_ShowsTheErrorAndStartsNothing()
        Call New Plugin2().Load(app)
        Dim connectItem As ToolStripMenuItem = ConnectItemFor("vm-off")

        ' The error is a MessageBox, closed here once it opens.
        Dim click As Threading.Thread = StartClientThread(AddressOf connectItem.PerformClick)
        Dim deadline As Date = Date.Now.AddSeconds(20)
        ' The wait ends when a form opens, when the click returns without one, or after 20 s.
        While Application.OpenForms.Count = 0 AndAlso click.IsAlive AndAlso Date.Now < deadline
            Threading.Thread.Sleep(100)
        End While
        Assert.Null(clientFailure)
        ' Single fails unless exactly one form, the error box, is open.
        Dim shown As Form = Application.OpenForms.Cast(Of Form)().Single()
        ' Mono's MessageBox keeps its text in a field of its own.
        Assert.Equal("Could Not Connect to Specificed VM", shown.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(shown))
        ' The box belongs to the click thread, so Close is sent to it through Invoke.
        shown.Invoke(New MethodInvoker(AddressOf shown.Close))

        Assert.True(click.Join(TimeSpan.FromSeconds(20)), "the error did not close")
        ' For a machine with no address, no .rdp folder is made and no client runs.
        Assert.False(Directory.Exists(Path.Combine(home, "IxrinoRDP")))
        Assert.False(File.Exists(Path.Combine(home, "mstsc.log")))
    End Sub

    <Fact>
    Public Sub SettingsView_Save_IsUsedByTheNextConnect()
        Call New Plugin2().Load(app)
        Dim settings As RDP_Configure = OpenSettingsView()

        ' The boxes left alone stay unchecked and are saved as "0"; audio unchecked is saved as
        ' "2".
        settings.Controls.OfType(Of ComboBox)().Single().SelectedItem = "1024,768"
        CheckBoxOf(settings, "Redirect local drives").Checked = True
        CheckBoxOf(settings, "Disable wallpaper").Checked = True
        settings.Controls.OfType(Of Button)().Single().PerformClick()

        Assert.Equal("1024,768", Microsoft.Win32.Registry.GetValue(RDP_KEY, "screenres", "never"))
        Assert.Equal("1", Microsoft.Win32.Registry.GetValue(RDP_KEY, "EnableDriveRedirection:i:", "never"))
        Assert.Equal("1", Microsoft.Win32.Registry.GetValue(RDP_KEY, "disable wallpaper:i:", "never"))
        Assert.Equal("0", Microsoft.Win32.Registry.GetValue(RDP_KEY, "disable themes:i:", "never"))
        Assert.Equal("2", Microsoft.Win32.Registry.GetValue(RDP_KEY, "AudioRedirectionMode:i:", "never"))

        Dim result As String() = Connect("vm-1", "127.0.0.11")
        Assert.Contains("disable wallpaper:i:1" & vbCrLf, result(0))
        Assert.Contains("EnableDriveRedirection:i:1" & vbCrLf, result(0))
        ' The saved "1024,768" becomes /w:1024 /h:768.
        Assert.Equal("mstsc: would open 127.0.0.11 /w:1024 /h:768", result(1))
    End Sub

    <Fact>
    Public Sub SettingsView_OpensWithWhatIsStored_AndFullScreenConnectsWithF()
        ' Values stored before Load and before the view is made, which reads them only in its
        ' constructor.
        Microsoft.Win32.Registry.SetValue(RDP_KEY, "screenres", "Full Screen")
        Microsoft.Win32.Registry.SetValue(RDP_KEY, "AudioRedirectionMode:i:", "0")
        Call New Plugin2().Load(app)

        Dim settings As RDP_Configure = OpenSettingsView()
        Assert.Equal("Full Screen", settings.Controls.OfType(Of ComboBox)().Single().SelectedItem)
        Assert.True(CheckBoxOf(settings, "Play remote audio on this computer").Checked)
        ' A value never stored leaves its box unchecked.
        Assert.False(CheckBoxOf(settings, "Redirect local drives").Checked)

        Dim result As String() = Connect("vm-1", "127.0.0.11")
        Assert.Contains("AudioRedirectionMode:i:0" & vbCrLf, result(0))
        ' "Full Screen" gives /f in place of /w and /h.
        Assert.Equal("mstsc: would open 127.0.0.11 /f", result(1))
    End Sub

    <Fact>
    Public Sub ClientEvents_BeforeUnload_AreTakenWithoutWarning()
        Call New Plugin2().Load(app)
        Dim added As New ServerInfo With {.ServiceUrl = "https://localhost:9443/sdk"}

        ' A warning would never return, so the thread that raises the events must end.
        Dim client As Threading.Thread = StartClientThread(
            Sub()
                ' The view style change, the added server and both session events are raised
                ' before Unload; the thread must end within 20 s, which a warning box would
                ' prevent.
                app.Inventory.ViewStyle = InventoryStyles.HostVMsView
                app.AddServer(added)
                added.RaiseUserSessionEvent(UserSessionEventType.LoggedIn)
                ' LoggedOut goes to the first server, the one the plug-in connected to.
                app.ServerList(0).RaiseUserSessionEvent(UserSessionEventType.LoggedOut)
            End Sub)

        Assert.True(client.Join(TimeSpan.FromSeconds(20)), "a callback before Unload showed the warning")
        Assert.Null(clientFailure)
    End Sub

End Class
