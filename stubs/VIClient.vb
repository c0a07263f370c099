' Stand-in for the vSphere Client's plug-in API (VMware.VIClient.Plugins2), the host program that
' creates the plug-in and calls its Load. It holds only the members that the plug-in uses, and
' what a host needs to play its part: the extensions that the plug-in added, by extension point,
' a way to activate an extension and to set its context, and the events that the client raises.
Namespace VMware.VIClient.Plugins2

    Public Interface Plugin
        Sub Load(ByVal app As VIApp)
        Sub Unload()
    End Interface

    Public Delegate Sub ExtensionEvent(ByVal sender As Extension)
    Public Delegate Sub VIAppEvent(ByVal args As Object)
    Public Delegate Sub UserSessionDelegate(ByVal sender As ServerInfo, ByVal eventType As UserSessionEventType)

    Public Enum UserSessionEventType
        LoggedIn
        LoggedOut
    End Enum

    Public Enum InventoryStyles
        VmHostFolderView
        HostVMsView
    End Enum

    Public Class ManagedObjectReference
        Public Id As String
        Public ServerUuid As String
    End Class

    Public Class ExtensionContext
        ' A ManagedObjectReference, or a list of them when several objects are selected.
        Public [Object] As Object
    End Class

    Public Class InventoryDisplayConstraint
        Public ReadOnly DisplayStyles As New List(Of InventoryStyles)
    End Class

    Public Interface Extension
        Property Name As String
        Property Id As String
        ReadOnly Property Context As ExtensionContext
        Property Content As Object
        Property Image As Image
        Property SmallImage As Image
        Property Customizations As List(Of KeyValuePair(Of String, Object))
        Function AddNewDisplayConstraint(Of T As New)() As T
        Event Activated As ExtensionEvent
        Event ContextChanged As ExtensionEvent
    End Interface

    ''' <summary>
    ''' The host's extension: Activate is what the client does before it shows the content, and
    ''' SetContext what it does when the selection changes.
    ''' </summary>
    Public Class ClientExtension
        Implements Extension

        Public ReadOnly DisplayConstraints As New List(Of Object)
        Private _context As ExtensionContext

        Public Property Name As String Implements Extension.Name
        Public Property Id As String Implements Extension.Id
        Public Property Content As Object Implements Extension.Content
        Public Property Image As Image Implements Extension.Image
        Public Property SmallImage As Image Implements Extension.SmallImage
        Public Property Customizations As List(Of KeyValuePair(Of String, Object)) Implements Extension.Customizations
        Public Event Activated As ExtensionEvent Implements Extension.Activated
        Public Event ContextChanged As ExtensionEvent Implements Extension.ContextChanged

        Public ReadOnly Property Context As ExtensionContext Implements Extension.Context
            Get
                Return _context
            End Get
        End Property

        Public Function AddNewDisplayConstraint(Of T As New)() As T Implements Extension.AddNewDisplayConstraint
            Dim constraint As New T
            DisplayConstraints.Add(constraint)
            Return constraint
        End Function

        Public Sub Activate()
            RaiseEvent Activated(Me)
        End Sub

        Public Sub SetContext(ByVal selection As Object)
            _context = New ExtensionContext With {.Object = selection}
            RaiseEvent ContextChanged(Me)
        End Sub
    End Class

    Public Class Inventory
        Private _viewStyle As InventoryStyles

        Public Event ViewStyleChanged As EventHandler

        Public Property ViewStyle As InventoryStyles
            Get
                Return _viewStyle
            End Get
            Set(ByVal value As InventoryStyles)
                _viewStyle = value
                RaiseEvent ViewStyleChanged(Me, EventArgs.Empty)
            End Set
        End Property

        ' The stand-in knows each object by its id alone.
        Public Function GetName(ByVal mor As ManagedObjectReference) As String
            Return mor.Id
        End Function
    End Class

    Public Class UserSession
        Public SessionCookie As Cookie
    End Class

    Public Class ServiceInstance
        Public ServerUuid As String
    End Class

    Public Class ServerInfo
        Public ServiceUrl As String
        Public ReadOnly UserSession As New UserSession
        Public ReadOnly ServiceInstance As New ServiceInstance

        Public Event UserSessionEvent As UserSessionDelegate

        Public Sub RaiseUserSessionEvent(ByVal eventType As UserSessionEventType)
            RaiseEvent UserSessionEvent(Me, eventType)
        End Sub
    End Class

    Public Class ServerEventArgs
        Public ServerList As List(Of ServerInfo)
    End Class

    Public Class VIApp
        Public ReadOnly ServerList As New List(Of ServerInfo)
        Public ReadOnly Inventory As New Inventory
        ' The extensions that plug-ins added, by extension point.
        Public ReadOnly Extensions As New Dictionary(Of String, List(Of ClientExtension))

        Public Event ServerAddRemoveEvent As VIAppEvent

        Public Function NewExtension() As Extension
            Return New ClientExtension
        End Function

        Public Sub AddExtension(ByVal extensionPoint As String, ByVal extension As Extension)
            If Not Extensions.ContainsKey(extensionPoint) Then
                Extensions(extensionPoint) = New List(Of ClientExtension)
            End If
            Extensions(extensionPoint).Add(DirectCast(extension, ClientExtension))
        End Sub

        Public Sub AddServer(ByVal server As ServerInfo)
            ServerList.Add(server)
            RaiseEvent ServerAddRemoveEvent(New ServerEventArgs With {.ServerList = New List(Of ServerInfo) From {server}})
        End Sub
    End Class

End Namespace

Namespace VMware.VIClient.Plugins2.ExtensionPoints

    Public Class Views
        Public Class Home
            Public Const Applications As String = "HomeView.Applications"

            Public Class Customization
                Public Const MULTI_VC_AWARE As String = "MULTI_VC_AWARE"
            End Class
        End Class
    End Class

    Public Class Menus
        Public Class Inventory
            Public Const VirtualMachine As String = "Menus.Inventory.VirtualMachine"
        End Class

        Public Class Main
            Public Const File As String = "Menus.Main.File"
        End Class
    End Class

End Namespace
