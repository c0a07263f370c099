Imports System.Text
Imports System.Net
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports System.IO
Imports System.Security.Permissions
Imports VimApi
Imports Microsoft.Win32

Module vc_functions

    Public rdp_screensize As String
    Public my_sessionID As String
    Public my_vcserver As String
    Public RDP_CONFIG_redirect_drives As Boolean
    Public RDP_CONFIG_redirect_audio As Boolean
    Public RDP_CONFIG_redirect_ports As Boolean
    Public RDP_CONFIG_redirect_printers As Boolean
    Public RDP_CONFIG_disable_themes As Boolean
    Public RDP_CONFIG_disable_wallpaper As Boolean
    Public RDP_CONFIG_display_connectionbar As Boolean
    Public RDP_CONFIG_pin_connectionbar As Boolean
    Public RDP_CONFIG_connect_console As Boolean
    Public SC As ServiceContent = New ServiceContent()
    Public VCConnection As VimService = New VimService()
    Public isBroker As Boolean = False
    Public selected_vm_MOREF As ManagedObjectReference = New ManagedObjectReference()

    ' function to return string with path to rdp file which can then be called by the process
    Public Function assemble_RDP_connection_File(ByVal filename As String, ByVal server_name As String) As String

        'registry entry to specify local devices for rdp

        Dim localDevicesKey As String

        localDevicesKey = "HKEY_CURRENT_USER\Software\Microsoft\Terminal Server Client\LocalDevices"

        'Use local drives 
        Microsoft.Win32.Registry.SetValue(localDevicesKey, server_name, 76, RegistryValueKind.DWord)

        ' look for location of plugins
        Dim pluginsPath As String

        pluginsPath = Microsoft.Win32.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\VMware, Inc.\VMware Virtual Infrastructure Client", "PluginsPath", "never")

        'build connection file as string

        Dim config_string As String
        Dim regstring As String
        Dim sw As StreamWriter

        ' Concatenating onto Nothing treats it as an empty string, so whichever directive is
        ' appended first still produces a clean first line.
        config_string = Nothing

        'check if customised rdp server setting is defined in the registry
        'if it is, insert console directive in to start of rdp file (connect to console)
        'MS do not officially support connecting to Virtual Machine servers via this method

        regstring = Microsoft.Win32.Registry.GetValue("HKEY_CURRENT_USER\Software\Ixrino\Plugins\RDP", "ConnectToServerConsole:i:", "never")

        ' GetValue returns the supplied default "never" when the value is absent, so a directive
        ' is written only when its value exists. The value name is also the directive prefix, so
        ' the registry stores just the part after the colon.
        If regstring <> "never" Then
            ' The value is read a second time here rather than reusing regstring. Directives
            ' appear in the file in the order these checks run.
            config_string = "ConnectToServerConsole:i:" & CStr(Microsoft.Win32.Registry.GetValue("HKEY_CURRENT_USER\Software\Ixrino\Plugins\RDP", "ConnectToServerConsole:i:", "never")) & vbCrLf
        End If

        'check if customised rdp server setting is defined in the registry
        'if it is, insert BBarenabled directive in to start of rdp file
        'if set to 1 - show the user the connecyion bar by default

        regstring = Microsoft.Win32.Registry.GetValue("HKEY_CURRENT_USER\Software\Ixrino\Plugins\RDP", "BBarEnabled:i:", "never")

        If regstring <> "never" Then
            config_string = config_string & "BBarEnabled:i:" & CStr(Microsoft.Win32.Registry.GetValue("HKEY_CURRENT_USER\Software\Ixrino\Plugins\RDP", "BBarEnabled:i:", "never")) & vbCrLf
        End If

        'check if customised rdp server setting is defined in the registry
        'if it is, insert BBarpinned directive in to start of rdp file
        'if set to 1 - pin the connection bar so it is not auto hidden

        regstring = Microsoft.Win32.Registry.GetValue("HKEY_CURRENT_USER\Software\Ixrino\Plugins\RDP", "BBarPinned:i:", "never")

        If regstring <> "never" Then
            config_string = config_string & "BBarPinned:i:" & CStr(Microsoft.Win32.Registry.GetValue("HKEY_CURRENT_USER\Software\Ixrino\Plugins\RDP", "BBarPinned:i:", "never")) & vbCrLf
        End If

        'check if customised rdp server setting is defined in the registry
        'if it is, insert audioredirectionmode directive in to start of rdp file
        'this has values 0,1,2
        'by default the audio is played back on the local PC
        'if 1 - audio playback disabled
        ' if 2 - audio played back on the remote server

        regstring = Microsoft.Win32.Registry.GetValue("HKEY_CURRENT_USER\Software\Ixrino\Plugins\RDP", "AudioRedirectionMode:i:", "never")

        If regstring <> "never" Then
            config_string = config_string & "AudioRedirectionMode:i:" & CStr(Microsoft.Win32.Registry.GetValue("HKEY_CURRENT_USER\Software\Ixrino\Plugins\RDP", "AudioRedirectionMode:i:", "never")) & vbCrLf
        End If

        'check if customised rdp server setting is defined in the registry
        'if it is, insert port redirection directive in to start of rdp file
        'if set to 1 - port redirection is enabled i.e local ports can be used by server

        regstring = Microsoft.Win32.Registry.GetValue("HKEY_CURRENT_USER\Software\Ixrino\Plugins\RDP", "EnablePortRedirection:i:", "never")

        If regstring <> "never" Then
            config_string = config_string & "EnablePortRedirection:i:" & CStr(Microsoft.Win32.Registry.GetValue("HKEY_CURRENT_USER\Software\Ixrino\Plugins\RDP", "EnablePortRedirection:i:", "never")) & vbCrLf
        End If

        'check if customised rdp server setting is defined in the registry
        'if it is, insert printer redirectiondirective in to start of rdp file
        'if set to 1 - priner redirection is enabled i.e printers can be used from local machine

        regstring = Microsoft.Win32.Registry.GetValue("HKEY_CURRENT_USER\Software\Ixrino\Plugins\RDP", "EnablePrinterRedirection:i:", "never")

        If regstring <> "never" Then
            config_string = config_string & "EnablePrinterRedirection:i:" & CStr(Microsoft.Win32.Registry.GetValue("HKEY_CURRENT_USER\Software\Ixrino\Plugins\RDP", "EnablePrinterRedirection:i:", "never")) & vbCrLf
        End If

        'check if customised rdp server setting is defined in the registry
        'if it is, insert disable themes directive in to start of rdp file
        'if set to 1 - themes are disabled

        regstring = Microsoft.Win32.Registry.GetValue("HKEY_CURRENT_USER\Software\Ixrino\Plugins\RDP", "disable themes:i:", "never")

        If regstring <> "never" Then
            config_string = config_string & "disable themes:i:" & CStr(Microsoft.Win32.Registry.GetValue("HKEY_CURRENT_USER\Software\Ixrino\Plugins\RDP", "disable themes:i:", "never")) & vbCrLf
        End If

        'check if customised rdp server setting is defined in the registry
        'if it is, insert disable wallpaper directive in to start of rdp file
        'if set to 1 - wallpaper is disabled

        regstring = Microsoft.Win32.Registry.GetValue("HKEY_CURRENT_USER\Software\Ixrino\Plugins\RDP", "disable wallpaper:i:", "never")

        If regstring <> "never" Then
            config_string = config_string & "disable wallpaper:i:" & CStr(Microsoft.Win32.Registry.GetValue("HKEY_CURRENT_USER\Software\Ixrino\Plugins\RDP", "disable wallpaper:i:", "never")) & vbCrLf
        End If

        'add in target server name
        config_string = config_string & "full address:s:" & server_name & vbCrLf

        'check if customised rdp server setting is defined in the registry
        'if it is, insert ixrino login id (used to drop password into rdp connectionfile)

        regstring = Microsoft.Win32.Registry.GetValue("HKEY_CURRENT_USER\Software\Ixrino\Plugins\RDP", "xtrid", "never")

        If regstring <> "never" Then
            config_string = config_string & "UserName:s:" & CStr(Microsoft.Win32.Registry.GetValue("HKEY_CURRENT_USER\Software\Ixrino\Plugins\RDP", "xtrid", "never")) & vbCrLf
        End If

        'check if customised rdp server setting is defined in the registry
        'if it is, insert domain password directive (used to drop ad domain password into rdp connectionfile)
        'MCS4 port is used to directly connect to MCS (management consoleserver) only for manual specified servers - not used by VC
        'if MCS4 enabled then the password is dropped into the connection file
        'The AD domain directive is also added although probably not needed

        regstring = Microsoft.Win32.Registry.GetValue("HKEY_CURRENT_USER\Software\Ixrino\Plugins\RDP", "domain:s:", "never")

        If regstring <> "never" Then

            config_string = config_string & "domain:s:" & CStr(Microsoft.Win32.Registry.GetValue("HKEY_CURRENT_USER\Software\Ixrino\Plugins\RDP", "domain:s:", "never")) & vbCrLf

        End If

        ' Sort out password dropping into rdp file using MCS4ms setting in registry
        ' MCS4ms is not used by Virtual Center connection - only by the command line clients and manual config clients.
        If regstring <> "never" Then
            ' regstring still holds the domain:s: lookup, so MCSPort is written only when a domain
            ' is set. Moving or reordering the domain block changes when this line appears.
            config_string = config_string & "MCSPort:i:" & CStr(Microsoft.Win32.Registry.GetValue("HKEY_CURRENT_USER\Software\Ixrino\Plugins\RDP", "MCSPort:i:", "never")) & vbCrLf
        End If

        ' Temp fix to fix connection problems under WS2008 Windows VirtualCenter servers and Clients
        ' As above - MCS4ms is not used by Virtual Center connection - only by the command line clients and manual config clients.
        regstring = Microsoft.Win32.Registry.GetValue("HKEY_CURRENT_USER\Software\Ixrino\Plugins\RDP", "authentication level:i:", "never")

        If regstring <> "never" Then
            config_string = config_string & "authentication level:i:" & CStr(Microsoft.Win32.Registry.GetValue("HKEY_CURRENT_USER\Software\Ixrino\Plugins\RDP", "authentication level:i:", "never")) & vbCrLf
        End If

        regstring = Microsoft.Win32.Registry.GetValue("HKEY_CURRENT_USER\Software\Ixrino\Plugins\RDP", "password 51:b:", "never")

        If regstring <> "never" Then

            config_string = config_string & "password 51:b:" & CStr(Microsoft.Win32.Registry.GetValue("HKEY_CURRENT_USER\Software\Ixrino\Plugins\RDP", "password 51:b:", "never")) & vbCrLf
        End If

        'check if EnableDriveredirection old style registry setting exists
        'add directives to config_string if it does

        regstring = Microsoft.Win32.Registry.GetValue("HKEY_CURRENT_USER\Software\Ixrino\Plugins\RDP", "EnableDriveRedirection:i:", "never")

        ' Only the exact string "1" enables this. It adds the wildcard drive list plus the enable
        ' flag, and any other value adds neither line.
        If regstring = "1" Then
            config_string = config_string & "drivestoredirect:s:*" & vbCrLf
            config_string = config_string & "EnableDriveRedirection:i:1" & vbCrLf
        End If

        ' With Append False, a file with the same name is replaced on every call instead of
        ' growing.
        Dim Append As Boolean = False
        Dim documentsPath As String

        ' Personal is the user's Documents folder, e.g. C:\Users\name\Documents. The result is
        ' then C:\Users\name\Documents\IxrinoRDP\vm1.rdp for filename "vm1".
        documentsPath = System.Environment.GetFolderPath(Environment.SpecialFolder.Personal)

        ' The folder name is spelled the same here, below, and in the returned path: file names
        ' are case-sensitive outside Windows.
        If Directory.Exists(documentsPath & "\IxrinoRDP") = False Then
            Directory.CreateDirectory(documentsPath & "\IxrinoRDP")
        End If

        ' open file to sw - write content - close it
        sw = New StreamWriter(documentsPath & "\IxrinoRDP\" & filename & ".rdp", Append, System.Text.Encoding.Unicode)
        ' Encoding.Unicode writes UTF-16 little-endian with a byte-order mark.
        sw.Write(config_string)
        ' Closing flushes the content before the path is returned, so the file is complete when
        ' the caller starts the process. The returned path is wrapped in double quotes so it stays
        ' one argument when it contains spaces.
        sw.Close()

        'return path string
        Return ("""" & documentsPath & "\IxrinoRDP\" & filename & ".rdp""")
    End Function

    ' function to get screen resolution from registry

    Public Function getScreenResolution() As String

        Dim result As String

        ' Returns "never" when no screen resolution has been saved. Callers must test for that
        ' string, not for Nothing or an empty string.
        result = Registry.GetValue("HKEY_CURRENT_USER\Software\Ixrino\Plugins\RDP", "screenres", "never")

        Return result

    End Function


    'certificate related functions

    Public Function ValidateCertificate(ByVal sender As Object, ByVal certificate As X509Certificate, ByVal chain As X509Chain, ByVal sslPolicyErrors As System.Net.Security.SslPolicyErrors) As Boolean
        ' Signature matches RemoteCertificateValidationCallback. The certificate is accepted only
        ' when no policy errors are reported.
        Return sslPolicyErrors = System.Net.Security.SslPolicyErrors.None
    End Function

    Public Function CheckValidationResult(ByVal sp As ServicePoint, ByVal cert As X509Certificate, ByVal req As WebRequest, ByVal problem As Integer) As Boolean
        ' Signature matches ICertificatePolicy.CheckValidationResult, where problem 0 means no
        ' error was found.
        Return problem = 0
    End Function


    ''' <summary>
    ''' Returns every object of type object_name reachable from RootFolder through folders,
    ''' datacenters, compute resources, resource pools and hosts. Returns Nothing if the request
    ''' fails.
    ''' </summary>
    Public Function find_objects(ByVal VCsession As VimService, ByVal RootFolder As ManagedObjectReference, ByVal object_name As String, ByVal pathset As String()) As ObjectContent()

        Dim propSpec As PropertySpec
        Dim propFilterSpec As PropertyFilterSpec

        Dim retrieveResult As ObjectContent()
        Dim RootFolderCollector As ManagedObjectReference

        Dim propertyFilterSpecs As PropertyFilterSpec()


        ' Specify the properties of the objects to be retrieved
        propSpec = New PropertySpec()
        propSpec.all = True
        propSpec.type = object_name

        ' pathset must not be Nothing, because this test would throw outside the Try. Pass an
        ' empty array to get all properties.
        If pathset.Length > 0 Then
            propSpec.pathSet = (pathset)
        Else
            ' The generated proxy sends "all" only when allSpecified is True. With a non-empty
            ' pathset, "all" is never sent and only the listed properties come back. With an empty
            ' pathset, every property is returned.
            propSpec.allSpecified = True
        End If

        Dim objSpec As ObjectSpec = New ObjectSpec()
        objSpec.obj = RootFolder
        ' With skip False, the root object itself is also checked against object_name.
        objSpec.skip = False

        ' Now create Filter Spec
        Dim folderTraversalSpec As TraversalSpec = New TraversalSpec()
        Dim datacenterVMTraversalSpec As TraversalSpec = New TraversalSpec()
        Dim datacenterHostTraversalSpec As TraversalSpec = New TraversalSpec()
        Dim computeResourceRpTraversalSpec As TraversalSpec = New TraversalSpec()
        Dim computeResourceHostTraversalSpec As TraversalSpec = New TraversalSpec()
        Dim resourcePoolTraversalSpec As TraversalSpec = New TraversalSpec()
        Dim resourcePoolVmTraversalSpec As TraversalSpec = New TraversalSpec()

        ' Create a traversal spec that starts from the 'root' objects and traverses down the inventory folder tree
        folderTraversalSpec.type = "Folder"
        folderTraversalSpec.name = "folderTraversalSpec"
        folderTraversalSpec.path = "childEntity"
        folderTraversalSpec.skip = False

        Dim folderSelectionSpec_1 As SelectionSpec = New SelectionSpec()
        Dim folderSelectionSpec_2 As SelectionSpec = New SelectionSpec()
        Dim folderSelectionSpec_3 As SelectionSpec = New SelectionSpec()
        Dim folderSelectionSpec_4 As SelectionSpec = New SelectionSpec()
        Dim folderSelectionSpec_5 As SelectionSpec = New SelectionSpec()
        Dim folderSelectionSpec_6 As SelectionSpec = New SelectionSpec()
        Dim folderSelectionSpec_7 As SelectionSpec = New SelectionSpec()
        folderSelectionSpec_1.name = "folderTraversalSpec"
        folderSelectionSpec_2.name = "datacenterHostTraversalSpec"
        folderSelectionSpec_3.name = "datacenterVmTraversalSpec"
        folderSelectionSpec_4.name = "computeResourceRpTraversalSpec"
        folderSelectionSpec_5.name = "computeResourceHostTraversalSpec"
        folderSelectionSpec_6.name = "hostVmTraversalSpec"
        folderSelectionSpec_7.name = "resourcePoolVmTraversalSpec"


        ' Selection specs refer to traversal specs by their name strings, so each name here must
        ' match a TraversalSpec.name exactly, including case. A spec may be named before it is
        ' defined, because names are resolved across the whole objSpec.selectSet.
        folderTraversalSpec.selectSet = New SelectionSpec() {folderSelectionSpec_1, folderSelectionSpec_2, folderSelectionSpec_3, folderSelectionSpec_4, folderSelectionSpec_5, folderSelectionSpec_6, folderSelectionSpec_7}

        ' next create traversal spec for datacenter - virtual machines
        Dim selectionSpec_1 As SelectionSpec = New SelectionSpec()
        datacenterVMTraversalSpec.name = "datacenterVmTraversalSpec"
        datacenterVMTraversalSpec.type = "Datacenter"
        datacenterVMTraversalSpec.path = "vmFolder"
        datacenterVMTraversalSpec.skip = False
        selectionSpec_1.name = "folderTraversalSpec"
        datacenterVMTraversalSpec.selectSet = New SelectionSpec() {selectionSpec_1}

        ' next create traversal spec for datacenter - hosts
        Dim hostSelectionSpec As SelectionSpec = New SelectionSpec()
        datacenterHostTraversalSpec.name = "datacenterHostTraversalSpec"
        datacenterHostTraversalSpec.type = "Datacenter"
        datacenterHostTraversalSpec.path = "hostFolder"
        datacenterHostTraversalSpec.skip = False
        hostSelectionSpec.name = "folderTraversalSpec"
        datacenterHostTraversalSpec.selectSet = New SelectionSpec() {hostSelectionSpec}

        ' next create traversal spec for datacenter - individual host
        computeResourceHostTraversalSpec.name = "computeResourceHostTraversalSpec"
        computeResourceHostTraversalSpec.type = "ComputeResource"
        computeResourceHostTraversalSpec.path = "host"
        ' This spec has no selectSet, so traversal stops at the hosts it reaches.
        computeResourceHostTraversalSpec.skip = False

        ' next create traversal spec for datacenter - resource pools
        Dim resourcePoolSelectionSpec As SelectionSpec = New SelectionSpec()
        computeResourceRpTraversalSpec.name = "computeResourceRpTraversalSpec"
        computeResourceRpTraversalSpec.type = "ComputeResource"
        computeResourceRpTraversalSpec.path = "resourcePool"
        computeResourceRpTraversalSpec.skip = False
        resourcePoolSelectionSpec.name = "resourcePoolTraversalSpec"
        computeResourceRpTraversalSpec.selectSet = New SelectionSpec() {resourcePoolSelectionSpec}

        ' next create traversal spec for pool to pool
        Dim resourcePoolTraversalSpecSelectionSpec_1 As SelectionSpec = New SelectionSpec()
        Dim resourcePoolTraversalSpecSelectionSpec_2 As SelectionSpec = New SelectionSpec()
        resourcePoolTraversalSpec.name = "resourcePoolTraversalSpec"
        resourcePoolTraversalSpec.type = "ResourcePool"
        resourcePoolTraversalSpec.path = "resourcePool"
        resourcePoolTraversalSpec.skip = False
        resourcePoolTraversalSpecSelectionSpec_1.name = "resourcePoolTraversalSpec"
        resourcePoolTraversalSpecSelectionSpec_2.name = "resourcePoolVmTraversalSpec"
        ' Including itself lets the traversal follow nested resource pools to any depth.
        resourcePoolTraversalSpec.selectSet = New SelectionSpec() {resourcePoolTraversalSpecSelectionSpec_1, resourcePoolTraversalSpecSelectionSpec_2}


        Dim hostVmTraversalSpec As TraversalSpec = New TraversalSpec()
        Dim hostVmTraversalSpecSelectionSpec_1 As SelectionSpec = New SelectionSpec()

        ' next create traversal spec for host to virtual machine
        hostVmTraversalSpec.name = "hostVmTraversalSpec"
        hostVmTraversalSpec.type = "HostSystem"
        hostVmTraversalSpec.path = "vm"
        hostVmTraversalSpec.skip = False
        hostVmTraversalSpecSelectionSpec_1.name = "folderTraversalSpec"
        hostVmTraversalSpec.selectSet = New SelectionSpec() {hostVmTraversalSpecSelectionSpec_1}

        'Final traversal spec for pool to virtual machine
        resourcePoolVmTraversalSpec.name = "resourcePoolVmTraversalSpec"
        resourcePoolVmTraversalSpec.type = "ResourcePool"
        resourcePoolVmTraversalSpec.path = "vm"
        ' This spec has no selectSet, so traversal ends at the virtual machines of each pool.
        resourcePoolVmTraversalSpec.skip = False

        ' Next, add the traversal specs to the object spec
        objSpec.selectSet = New SelectionSpec() {folderTraversalSpec, datacenterVMTraversalSpec, datacenterHostTraversalSpec, computeResourceHostTraversalSpec, computeResourceRpTraversalSpec, resourcePoolTraversalSpec, hostVmTraversalSpec, resourcePoolVmTraversalSpec}
        ' Next we create the property filter specification

        propFilterSpec = New PropertyFilterSpec()
        propFilterSpec.objectSet = New ObjectSpec() {objSpec}
        propFilterSpec.propSet = New PropertySpec() {propSpec}

        ' Retrieve PropertyCollector MoRef     
        RootFolderCollector = New ManagedObjectReference()
        RootFolderCollector.type = "PropertyCollector"
        ' This is a fixed reference value, so this call does not read SC.
        RootFolderCollector.Value = "propertyCollector"

        ' Next we finally get property collector to run for us. 
        ' This is done by passing the filter spec to the retrieve properties method exposed by the property collector object.
        propertyFilterSpecs = New PropertyFilterSpec() {propFilterSpec}
        Try
            ' Runs on the session passed in, so that session must already be logged in before
            ' calling.
            retrieveResult = VCsession.RetrieveProperties(RootFolderCollector, propertyFilterSpecs)
            ' as result is an array just return the array back to the calling function
            Return retrieveResult

        Catch ex As Exception
            ' Any failure collapses to Nothing, so callers must check for Nothing before indexing
            ' the result.
            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Returns all properties of the single object MoRef, using the session passed in. Returns
    ''' Nothing on any failure.
    ''' </summary>
    Public Function view_object(ByVal VCsession As VimService, ByVal MoRef As ManagedObjectReference) As ObjectContent()

        Dim propSpec As PropertySpec
        Dim propFilterSpec As PropertyFilterSpec

        Dim retrieveResult As ObjectContent()
        Dim RootFolderCollector As ManagedObjectReference

        Dim propertyFilterSpecs As PropertyFilterSpec()

        Try


            ' Specify the properties of the object to be retrieved
            propSpec = New PropertySpec()
            propSpec.all = True
            ' A Nothing MoRef throws here inside the Try and ends as a Nothing result.
            propSpec.type = MoRef.type
            propSpec.allSpecified = True

            Dim objSpec As ObjectSpec = New ObjectSpec()
            objSpec.obj = MoRef

            ' Create the property filter
            propFilterSpec = New PropertyFilterSpec()
            propFilterSpec.objectSet = New ObjectSpec() {objSpec}
            propFilterSpec.propSet = New PropertySpec() {propSpec}

            ' Retrieve PropertyCollector MoRef     
            RootFolderCollector = New ManagedObjectReference()
            RootFolderCollector.type = "PropertyCollector"
            RootFolderCollector.Value = "propertyCollector"

            ' Next we finally get property collector to run for us.
            ' This is done by passing the filter spec to the retrieve properties method exposed by the property collector object.
            propertyFilterSpecs = New PropertyFilterSpec() {propFilterSpec}
            retrieveResult = VCsession.RetrieveProperties(RootFolderCollector, propertyFilterSpecs)
            Return retrieveResult
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

End Module
