''' <summary>
''' Plays the vSphere Client's part: one vCenter holding the virtual machines named on the command
''' line as id=address, the plug-in loaded, and one window with those machines, the menu items
''' that the plug-in adds for the selected one (right click), and a tab for each of its views.
''' </summary>
Module Program

    ''' <summary>
    ''' The same URL is the server's ServiceUrl and the key its machines are stored under in
    ''' VimApi.VimService.Servers; the stub VimService finds its objects by its Url, so the two
    ''' strings must match.
    ''' </summary>
    Private Const SERVICE_URL As String = "https://localhost/sdk"
    ''' <summary>
    ''' Each selection below carries this UUID, which ties the selected machine to this one server.
    ''' </summary>
    Private Const SERVER_UUID As String = "example-vcenter"

    Sub Main(ByVal args As String())
        Dim app As New VIApp
        Dim server As New ServerInfo With {.ServiceUrl = SERVICE_URL}
        server.UserSession.SessionCookie = New System.Net.Cookie("vmware_soap_session", Guid.NewGuid().ToString(), "/", "localhost")
        server.ServiceInstance.ServerUuid = SERVER_UUID
        app.ServerList.Add(server)

        Dim vms As New List(Of VimApi.ObjectContent)
        Dim vmList As New ListBox With {.Dock = DockStyle.Left, .Width = 160}
        For Each arg As String In args
            Dim idAndAddress As String() = arg.Split("="c)
            Dim guest As New VimApi.GuestInfo With {.ipAddress = idAndAddress(1)}
            ' Each machine gets a config and a guest property, which the stub's RetrieveProperties
            ' hands back when asked for them by name or with "all".
            vms.Add(New VimApi.ObjectContent With {
                .obj = New VimApi.ManagedObjectReference With {.Value = idAndAddress(0), .type = "VirtualMachine"},
                .propSet = {New VimApi.DynamicProperty With {.name = "config", .val = New VimApi.VirtualMachineConfigInfo},
                            New VimApi.DynamicProperty With {.name = "guest", .val = guest}}})
            vmList.Items.Add(idAndAddress(0))
        Next
        ' The machines are stored before Load, so anything the plug-in asks of this server from
        ' Load on finds them.
        VimApi.VimService.Servers(SERVICE_URL) = vms

        Dim rdpPlugin As New Plugin2.Plugin2
        rdpPlugin.Load(app)

        ' This throws KeyNotFoundException if the plug-in added nothing at this point; the list is
        ' the one the client holds, not a copy taken now.
        Dim menuExtensions As List(Of ClientExtension) = app.Extensions(Menus.Inventory.VirtualMachine)
        AddHandler vmList.SelectedIndexChanged,
            Sub()
                For Each ext As ClientExtension In menuExtensions
                    ' CStr of an empty selection gives Nothing, so clearing the selection sets a
                    ' reference with no id.
                    ext.SetContext(New ManagedObjectReference With {.Id = CStr(vmList.SelectedItem), .ServerUuid = SERVER_UUID})
                Next
            End Sub
        vmList.ContextMenuStrip = New ContextMenuStrip
        AddHandler vmList.ContextMenuStrip.Opening,
            Sub(sender As Object, e As System.ComponentModel.CancelEventArgs)
                ' The menu is rebuilt on every opening, and each extension is activated before its
                ' Content is read, the same order the tests keep.
                vmList.ContextMenuStrip.Items.Clear()
                For Each ext As ClientExtension In menuExtensions
                    ext.Activate()
                    vmList.ContextMenuStrip.Items.Add(DirectCast(ext.Content, ToolStripItem))
                Next
                ' With nothing selected the items are still built, but the menu does not open.
                e.Cancel = vmList.SelectedItem Is Nothing
            End Sub

        Dim tabs As New TabControl With {.Dock = DockStyle.Fill}
        For Each point As KeyValuePair(Of String, List(Of ClientExtension)) In app.Extensions
            ' Every other extension point becomes tabs, one per extension; a Content that is not a
            ' Control makes the cast below throw.
            If point.Key = Menus.Inventory.VirtualMachine Then Continue For
            For Each ext As ClientExtension In point.Value
                ext.Activate()
                Dim page As New TabPage(ext.Name)
                page.Controls.Add(DirectCast(ext.Content, Control))
                tabs.TabPages.Add(page)
            Next
        Next

        Dim window As New Form With {.Text = "vSphere Client (stand-in)", .Width = 560, .Height = 400}
        window.Controls.Add(tabs)
        window.Controls.Add(vmList)
        ' Unload runs once the window has closed, after Application.Run has nothing left to show.
        AddHandler window.FormClosed, Sub() rdpPlugin.Unload()
        Application.Run(window)
    End Sub

End Module
