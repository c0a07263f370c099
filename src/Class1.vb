' Adds a "Connect via RDP" item to the vSphere client's virtual machine inventory menu and starts
' the Windows Remote Desktop client against the selected VM's guest IP address. Plugin2.Load must
' run first. It stores the VIApp in the shared ExtensionAwareTMI.VI_APP, registers the menu, view
' and event extensions, and points VCConnection at the first server with that session's cookie.
' When the menu extension activates, its content becomes an ExtensionAwareTMI. A click on that
' item seeds a default window size in the registry, records the selected VM through
' GetDisplayString, looks up the guest address and launches mstsc with full-screen or width/height
' switches.
Imports VMware.VIClient.Plugins2
Imports VMware.VIClient.Plugins2.ExtensionPoints
Imports System.Windows.Forms
''' <summary>
''' Menu item bound to one client extension: it takes its caption from the extension, reads the
''' extension's selection context on click, and uses the extension Id to decide whether to add
''' window-size switches to the Remote Desktop command line.
''' </summary>
Public Class ExtensionAwareTMI
    Inherits ToolStripMenuItem

    ''' <summary>
    ''' Holds components created by InitializeComponent; Dispose releases them only on an explicit
    ''' dispose, not during finalization.
    ''' </summary>
    Private components As System.ComponentModel.IContainer = Nothing

    ''' <summary>
    ''' Set only through Init, so it stays Nothing when a constructor without an extension was used;
    ''' OnClick reads its Id and GetDisplayString reads its Context.
    ''' </summary>
    Private _associatedExtension As Extension

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
    End Sub

    Private Shared itemNo As Integer = 0
    ''' <summary>
    ''' Assigned by Plugin2.Load; GetDisplayString writes the selected VM reference only while this
    ''' is set.
    ''' </summary>
    Public Shared VI_APP As VIApp = Nothing

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Adding the item to the container lets the container dispose it along with its other
    ''' components.
    ''' </summary>
    Public Sub New(ByVal container As System.ComponentModel.IContainer)
        MyBase.New()

        container.Add(Me)

        InitializeComponent()
    End Sub

    ''' <summary>
    ''' The caption shown in the menu is the extension's Name, so the "rdpconnect" extension appears
    ''' as "Connect via RDP".
    ''' </summary>
    Public Sub New(ByVal extension As Extension)
        InitializeComponent()

        Init(extension)
        Me.Name = extension.Name
        Me.Text = Me.Name
    End Sub

    Private Sub Init(ByVal extension As Extension)
        If (Not extension Is Nothing) Then
            _associatedExtension = extension
        End If
    End Sub

    ''' <summary>
    ''' The base call comes first so Click subscribers run before the Remote Desktop launch logic.
    ''' </summary>
    Protected Overrides Sub OnClick(ByVal e As System.EventArgs)
        MyBase.OnClick(e)

        ' Registry.GetValue returns the "never" default when the key exists but the value does
        ' not, and Nothing when the key itself is missing.
        Dim storedScreenRes As String = DirectCast(Microsoft.Win32.Registry.GetValue("HKEY_CURRENT_USER\Software\Ixrino\Plugins\RDP", "screenres", "never"), String)

        ' VB's = treats Nothing and "" as equal, so a missing key or an empty value matches this
        ' check and the next; this one also matches "never" (no size saved). Each seeds "800,600".
        If storedScreenRes = "" Or storedScreenRes = "never" Then
            Microsoft.Win32.Registry.SetValue("HKEY_CURRENT_USER\Software\Ixrino\Plugins\RDP", "screenres", "800,600", Microsoft.Win32.RegistryValueKind.String)
        End If
        If storedScreenRes = Nothing Then
            Microsoft.Win32.Registry.SetValue("HKEY_CURRENT_USER\Software\Ixrino\Plugins\RDP", "screenres", "800,600", Microsoft.Win32.RegistryValueKind.String)
        End If

        ' The string result is discarded; the call is made for its side effect of filling
        ' selected_vm_MOREF before the lookup below uses it.
        GetDisplayString()

        ' Each returned object content is scanned property by property, and only a property named
        ' "config" triggers a connection attempt.
        Dim pc As VimApi.ObjectContent() = view_object(VCConnection, selected_vm_MOREF)
        'parse name from reservoir
        For i As Integer = 0 To pc.Length - 1
            Dim p As Array = pc(i).propSet

            For j As Integer = 0 To p.Length - 1
                Dim d As VimApi.DynamicProperty = p(j)
                Dim guestAddress As String
                If d.name = "config" Then
                    Dim vmConfig_Info As VimApi.VirtualMachineConfigInfo = d.val
                    ' The guest address is fetched in a separate lookup by find_gethostname rather
                    ' than from the config value just read.
                    guestAddress = find_gethostname(selected_vm_MOREF)
                    ' A powered-off VM, or one without guest tools, reports no address to connect to.
                    If guestAddress = "" Then
                        MessageBox.Show("Could Not Connect to Specificed VM")
                        Exit Sub
                    End If
                    ' The returned string is placed first on the mstsc command line, ahead of any
                    ' size switches.
                    Dim rdpFile As String = assemble_RDP_connection_File(guestAddress, guestAddress)
                    Dim rdpprocess As New System.Diagnostics.Process 'this is an instance of the class used to run the process
                    rdpprocess.StartInfo.WorkingDirectory = System.Environment.SystemDirectory


                    rdpprocess.StartInfo.FileName = "mstsc.exe"


                    ' Only the "rdpconnect" extension gets arguments; for any other Id the
                    ' Arguments string stays empty, so the connection string is not passed to
                    ' mstsc.
                    If _associatedExtension.Id = "rdpconnect" Then
                        Dim screenRes As String = getScreenResolution()

                        ' "Full Screen" is the one stored value that selects the /f switch instead
                        ' of explicit dimensions.
                        If screenRes = "Full Screen" Then
                            rdpprocess.StartInfo.Arguments = rdpFile & " /f "
                        Else
                            Dim widthHeight() As String
                            ' The stored size is "width,height", so "1024,768" becomes " /w:1024
                            ' /h:768". widthHeight(1) needs a comma in the value.
                            widthHeight = Split(screenRes, ",")
                            rdpprocess.StartInfo.Arguments = rdpFile & " /w:" & widthHeight(0) & " /h:" & widthHeight(1)
                        End If
                    End If

                    ' Only the process start is guarded; a VM without an address is turned away
                    ' above, and other lookup failures are not caught here.
                    Try
                        rdpprocess.Start()
                    Catch ex As Exception
                        MessageBox.Show("Could Not Connect to Specificed VM")
                    End Try

                End If

            Next
        Next
    End Sub


    ''' <summary>
    ''' Returns "No Data" when the extension, its context or the context object is missing;
    ''' otherwise it points selected_vm_MOREF at the selection, always with type "VirtualMachine".
    ''' </summary>
    Private Function GetDisplayString() As String
        If (_associatedExtension Is Nothing) Then
            Return "No Data"
        End If

        If (_associatedExtension.Context Is Nothing) Then
            Return "No Data"
        End If

        If (_associatedExtension.Context.Object Is Nothing) Then
            Return "No Data"
        End If

        If (TypeOf _associatedExtension.Context.Object Is IList) Then
            'Multiple objects selected
            Dim objList As IList = _associatedExtension.Context.Object

            ' The element type is tested on the first item only; each reference in the loop
            ' overwrites the same target, so the last one wins: selecting VM A then VM B leaves
            ' B's Id stored.
            If (TypeOf objList.Item(0) Is ManagedObjectReference) Then
                For Each mor As ManagedObjectReference In objList
                    If VI_APP Is Nothing = False Then
                        With selected_vm_MOREF
                            .Value = mor.Id
                            .type = "VirtualMachine"
                        End With

                    End If

                Next
            End If
        ElseIf (TypeOf _associatedExtension.Context.Object Is ManagedObjectReference) Then
            'Single object selected
            Dim mor As ManagedObjectReference
            ' A single selection is stored the same way as one list element.
            mor = _associatedExtension.Context.Object
            If VI_APP Is Nothing = False Then
                With selected_vm_MOREF
                    .Value = mor.Id
                    .type = "VirtualMachine"
                End With
            End If

        End If

    End Function
    ''' <summary>
    ''' Runs its own view_object query for the given reference and scans every property set of the
    ''' result, in the same order OnClick uses.
    ''' </summary>
    Public Function find_gethostname(ByVal VM_MOREF As VimApi.ManagedObjectReference) As String
        Dim pc As VimApi.ObjectContent() = view_object(VCConnection, VM_MOREF)
        'parse name from reservoir
        For i As Integer = 0 To pc.Length - 1
            Dim p As Array = pc(i).propSet

            For j As Integer = 0 To p.Length - 1
                Dim d As VimApi.DynamicProperty = p(j)

                ' Returns the ipAddress of the first "guest" property found. If there is none, or
                ' the guest reports no address, the result is Nothing.
                If d.name = "guest" Then
                    Dim vmGuestinfo As VimApi.GuestInfo = d.val
                    Return vmGuestinfo.ipAddress
                End If

            Next
        Next
    End Function

End Class
''' <summary>
''' Plugin entry point for the vSphere client: Load wires up extensions and the web-service session,
''' and Unload marks the plug-in as gone so late callbacks can be reported.
''' </summary>
Public Class Plugin2
    Implements Plugin
    ''' <summary>
    ''' Shared with ExtensionAwareTMI through its VI_APP field and cleared again by Unload.
    ''' </summary>
    Public _viApp As VIApp

    Private _VCConnectContext As ExtensionContext = Nothing

    ''' <summary>
    ''' Captures the synchronization context of the thread that called Load; Unload clears it.
    ''' </summary>
    Private _loaderSyncContext As System.Threading.SynchronizationContext

    ''' <summary>
    ''' Set by Unload and reset by Load; OnAnyCallback reads it to detect callbacks that arrive
    ''' after unloading.
    ''' </summary>
    Private _unloaded As Boolean = False

    Private Shared _nextInt As Integer = 0

    ''' <summary>
    ''' Rejects a null application first, because every registration step below dereferences _viApp.
    ''' </summary>
    Public Sub Load(ByVal app As VIApp) Implements Plugin.Load
        If (app Is Nothing) Then
            Throw New Exception("Plugin.Load() viApp is null. Failing load!")
        End If

        _viApp = app
        ExtensionAwareTMI.VI_APP = _viApp
        _loaderSyncContext = System.Threading.SynchronizationContext.Current

        ' The four registration calls need _viApp to be set, which is why the assignments above
        ' come first.
        Add_RDP_ConstrainedInventoryMenu()
        SetViewStyleChangedHandler()
        AddAllViews()
        SetServerEventListeners()
        _unloaded = False

        '' Creating the session with the ESX server
        Dim server As VMware.VIClient.Plugins2.ServerInfo
        ' Only the first connected server is used for the web-service session.
        server = _viApp.ServerList(0)

        vc_functions.my_vcserver = server.ServiceUrl
        vc_functions.my_sessionID = server.UserSession.SessionCookie.ToString

        ' A fresh cookie container carrying the client's own session cookie lets calls through
        ' VCConnection reuse the logged-in session without a separate login.
        VCConnection.CookieContainer = New System.Net.CookieContainer()
        VCConnection.CookieContainer.Add(server.UserSession.SessionCookie)
        VCConnection.Url = vc_functions.my_vcserver

        ' ServiceInstance is the root managed object of the vSphere API, and
        ' RetrieveServiceContent on it returns the service content stored in vc_functions.SC.
        Dim serviceInstance As New VimApi.ManagedObjectReference
        serviceInstance.Value = "ServiceInstance"
        serviceInstance.type = "ServiceInstance"
        vc_functions.SC = VCConnection.RetrieveServiceContent(serviceInstance)

    End Sub

    ''' <summary>
    ''' Handlers added during Load are not removed here, so later events still reach OnAnyCallback,
    ''' which reports them.
    ''' </summary>
    Public Sub Unload() Implements Plugin.Unload
        _viApp = Nothing
        _loaderSyncContext = Nothing
        _unloaded = True
    End Sub

#Region "Plugin support for 'ViewStyleChanged' API"
    Private Sub SetViewStyleChangedHandler()
        If (_viApp Is Nothing) Then
            Return
        End If

        AddHandler _viApp.Inventory.ViewStyleChanged, New EventHandler(AddressOf OnInventoryViewStyleChanged)
    End Sub

    ''' <summary>
    ''' The current view style is read into a local and not kept after the method returns.
    ''' </summary>
    Private Sub OnInventoryViewStyleChanged(ByVal sender As Object, ByVal e As EventArgs)
        OnAnyCallback()

        Dim obj As Inventory = TryCast(sender, Inventory)
        Dim currentInventoryView As InventoryStyles = Nothing

        If (Not obj Is Nothing) Then
            currentInventoryView = obj.ViewStyle
        End If
    End Sub

#End Region

#Region "Plugin support for 'ContextChanged' API"
    Private Sub OnVCConnectContextChanged(ByVal sender As Extension)
        OnAnyCallback()
        _VCConnectContext = sender.Context
    End Sub
#End Region

#Region "Plugin Support for Adding Views into the application"
    ''' <summary>
    ''' Finds extension points by reflection: for each nested type of ExtensionPoints.Views, a
    ''' public field named "Applications" is read and its string value becomes a view extension
    ''' point.
    ''' </summary>
    Private Sub AddAllViews()
        Dim viewExtType As Type = GetType(ExtensionPoints.Views)
        Dim innerClasses As Type() = viewExtType.GetNestedTypes

        For Each ic As Type In innerClasses

            Dim innerClassFields As Reflection.FieldInfo() = ic.GetFields

            For Each f As Reflection.FieldInfo In innerClassFields
                If f.Name = "Applications" Then
                    ' GetValue(Nothing) reads the field as a shared member; a non-string value
                    ' becomes Nothing through TryCast.
                    Dim s As String = TryCast(f.GetValue(Nothing), String)
                    AddViewExtension(s)
                End If
            Next
        Next

    End Sub

    ''' <summary>
    ''' Accepts a single reference or a List of references (using the first element), then returns
    ''' the server whose ServerUuid matches, or Nothing when no reference or no server matches.
    ''' </summary>
    Private Function GetServerInfo(ByVal contextObject As Object) As ServerInfo
        Dim mor As ManagedObjectReference = TryCast(contextObject, ManagedObjectReference)

        If (mor Is Nothing) Then
            Dim morList As List(Of ManagedObjectReference) = TryCast(contextObject, List(Of ManagedObjectReference))

            If (morList.Count > 0) Then
                mor = (morList(0))
            End If
        End If

        If (Not mor Is Nothing) Then
            For Each svrInfo As ServerInfo In _viApp.ServerList
                If (svrInfo.ServiceInstance.ServerUuid = mor.ServerUuid) Then
                    Return svrInfo
                End If
            Next
        End If

        Return Nothing
    End Function
#End Region

#Region "Plugin Support for 'UserSessionEvents'"
    ''' <summary>
    ''' Servers already connected get session handlers here; servers added later are handled by
    ''' OnServerAddRemove.
    ''' </summary>
    Private Sub SetServerEventListeners()
        If (_viApp Is Nothing) Then
            Return
        End If

        AddHandler _viApp.ServerAddRemoveEvent, New VIAppEvent(AddressOf OnServerAddRemove)

        For Each svrInfo As ServerInfo In _viApp.ServerList
            AddHandler svrInfo.UserSessionEvent, New UserSessionDelegate(AddressOf OnUserSessionEvent)
        Next
    End Sub

    Private Sub OnServerAddRemove(ByVal args As Object)
        OnAnyCallback()

        Dim callbackArgs As ServerEventArgs = TryCast(args, ServerEventArgs)
        ' Each server reported in the event arguments gets the same session handler as the servers
        ' present at load.
        For Each svrInfo As ServerInfo In callbackArgs.ServerList
            AddHandler svrInfo.UserSessionEvent, New UserSessionDelegate(AddressOf OnUserSessionEvent)
        Next
    End Sub

    Private Sub OnUserSessionEvent(ByVal sender As ServerInfo, ByVal eventType As UserSessionEventType)
        OnAnyCallback()
    End Sub
#End Region

#Region "Plugin Support for extending Inventory Menu"

    ''' <summary>
    ''' Registers the VM inventory menu item, shown only in the VmHostFolderView inventory style;
    ''' its Id "rdpconnect" is the value ExtensionAwareTMI.OnClick tests to add window-size
    ''' switches.
    ''' </summary>
    Private Sub Add_RDP_ConstrainedInventoryMenu()
        Dim menuExtension As Extension
        menuExtension = _viApp.NewExtension()

        Dim inventoryDisplay As InventoryDisplayConstraint = menuExtension.AddNewDisplayConstraint(Of InventoryDisplayConstraint)()
        inventoryDisplay.DisplayStyles.Add(InventoryStyles.VmHostFolderView)

        AddHandler menuExtension.Activated, New ExtensionEvent(AddressOf OnConstrainedMenuActivated)
        menuExtension.Name = "Connect via RDP"
        menuExtension.Id = "rdpconnect"
        _viApp.AddExtension(Menus.Inventory.VirtualMachine, menuExtension)

    End Sub

    ''' <summary>
    ''' Adds a view extension at the given point; home-view points also get MULTI_VC_AWARE set to
    ''' False in the customization list.
    ''' </summary>
    Private Sub AddViewExtension(ByVal extensionPoint As String)
        Dim appViewExtension As Extension = _viApp.NewExtension()

        appViewExtension.Name = "Ixrino RDP Plugin"

        AddHandler appViewExtension.Activated, New ExtensionEvent(AddressOf OnViewExtensionActivated)
        AddHandler appViewExtension.ContextChanged, New ExtensionEvent(AddressOf OnViewExtensionContextChanged)

        _nextInt = _nextInt + 1
        Dim result As New List(Of KeyValuePair(Of String, Object))()
        If (extensionPoint.Contains("HomeView")) Then
            result.Add(New KeyValuePair(Of String, Object)(Views.Home.Customization.MULTI_VC_AWARE, False))
        End If
        appViewExtension.Customizations = result
        appViewExtension.Image = My.Resources.RDP_plugin_32x32
        appViewExtension.SmallImage = My.Resources.RDP_plugin16x16
        _viApp.AddExtension(extensionPoint, appViewExtension)
    End Sub

    ''' <summary>
    ''' The configuration view is created on the first activation, and the handler is removed so
    ''' later activations keep that content; delegate equality compares target and method, so the
    ''' new delegate instance matches the one added.
    ''' </summary>
    Private Sub OnViewExtensionActivated(ByVal sender As Extension)
        OnAnyCallback()
        If Not (TypeOf sender.Content Is RDP_Configure) Then
            sender.Content = New RDP_Configure
            RemoveHandler sender.Activated, New ExtensionEvent(AddressOf OnViewExtensionActivated)
        End If
    End Sub

    ''' <summary>
    ''' Treats every public field of Menus.Main as an extension-point string and adds a generic menu
    ''' extension at each.
    ''' </summary>
    Private Sub AddAllMainMenus()
        Dim menuExtType As Type = GetType(ExtensionPoints.Menus.Main)
        Dim fieldList As Reflection.FieldInfo() = menuExtType.GetFields
        Dim s As String

        For Each f As Reflection.FieldInfo In fieldList
            s = TryCast(f.GetValue(Nothing), String)
            AddMenuExtension(_viApp, s)
        Next
    End Sub

    Private Sub OnViewExtensionContextChanged(ByVal sender As Extension)

        OnAnyCallback()

    End Sub

    ''' <summary>
    ''' Adds a File menu entry constrained to the HostVMsView inventory style, sharing the
    ''' activation handler with the RDP menu.
    ''' </summary>
    Private Sub AddConstrainedMainMenu()
        Dim menuExtension As Extension
        menuExtension = _viApp.NewExtension()

        Dim inventoryDisplay As InventoryDisplayConstraint = menuExtension.AddNewDisplayConstraint(Of InventoryDisplayConstraint)()
        inventoryDisplay.DisplayStyles.Add(InventoryStyles.HostVMsView)

        AddHandler menuExtension.Activated, New ExtensionEvent(AddressOf OnConstrainedMenuActivated)
        menuExtension.Name = "Constrained Menu"
        _viApp.AddExtension(Menus.Main.File, menuExtension)
    End Sub

    ''' <summary>
    ''' Activation sets an ExtensionAwareTMI as the extension's content and unsubscribes, so the
    ''' item is built once per extension.
    ''' </summary>
    Private Sub OnConstrainedMenuActivated(ByVal sender As Extension)
        OnAnyCallback()

        If Not (TypeOf sender Is ToolStripMenuItem) Then
            sender.Content = New ExtensionAwareTMI(sender)
            RemoveHandler sender.Activated, New ExtensionEvent(AddressOf OnConstrainedMenuActivated)
        End If
    End Sub

    Private Sub AddMenuExtension(ByVal app As VIApp, ByVal extensionPoint As String)
        Dim menuExtension As Extension

        menuExtension = _viApp.NewExtension()
        menuExtension.Name = "New Plugin Menu"
        AddHandler menuExtension.Activated, New ExtensionEvent(AddressOf OnMenuExtensionActivated)
        _viApp.AddExtension(extensionPoint, menuExtension)
    End Sub

    ''' <summary>
    ''' Returns String.Empty when no connected server has the given UUID.
    ''' </summary>
    Private Function GetServiceURL(ByVal serverUUID As String) As String
        For Each svr As ServerInfo In _viApp.ServerList
            If (svr.ServiceInstance.ServerUuid = serverUUID) Then
                Return svr.ServiceUrl
            End If
        Next

        Return String.Empty
    End Function

    ''' <summary>
    ''' Builds the menu item only if the content is not already a ToolStripItem, then unsubscribes
    ''' so it is not rebuilt.
    ''' </summary>
    Private Sub OnMenuExtensionActivated(ByVal sender As Extension)
        OnAnyCallback()

        If Not (TypeOf sender.Content Is ToolStripItem) Then
            sender.Content = New ExtensionAwareTMI(sender)
            RemoveHandler sender.Activated, New ExtensionEvent(AddressOf OnMenuExtensionActivated)
        End If
    End Sub

    ''' <summary>
    ''' Renames the item after the selection: VMs named "web" and "db" give "New Plugin: web db ",
    ''' while a single VM "web" gives "New Plugin: web".
    ''' </summary>
    Private Sub OnMenuExtensionContextChanged(ByVal sender As Extension)
        OnAnyCallback()

        Dim tmi As ToolStripMenuItem = TryCast(sender.Content, ToolStripMenuItem)

        If (TypeOf sender.Context.Object Is IList) Then
            Dim newMenuString As String = "New Plugin: "
            Dim objList As IList = sender.Context.Object


            If (TypeOf objList.Item(0) Is ManagedObjectReference) Then
                For Each mor As ManagedObjectReference In objList
                    newMenuString = newMenuString + _viApp.Inventory.GetName(mor) + " "
                Next
            End If

            tmi.Text = newMenuString
        ElseIf (TypeOf sender.Context.Object Is ManagedObjectReference) Then
            'Single object selected
            Dim mor As ManagedObjectReference = TryCast(sender.Context.Object, ManagedObjectReference)
            tmi.Text = "New Plugin: " + _viApp.Inventory.GetName(mor)
        End If
    End Sub

#End Region
    ''' <summary>
    ''' Called at the start of every callback in this class; after Unload it shows a message box and
    ''' captures a stack trace with file information, skipping this method's own frame.
    ''' </summary>
    Private Sub OnAnyCallback()
        If (_unloaded = True) Then
            MessageBox.Show("Callback(Check client logs) even though the plug-in was unloaded!!")
            Dim trace As New System.Diagnostics.StackTrace(1, True)
            Dim b As New System.Text.StringBuilder("Callback after unload identified in Sample plug-in")
            b.AppendLine("")
            b.Append(trace.ToString)
        End If

    End Sub
End Class
