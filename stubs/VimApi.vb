' Stand-in for vCenter behind the vSphere web service proxy (VimApi): an in-process VimService
' that answers RetrieveServiceContent and RetrieveProperties from the managed objects that the
' host side puts into Servers, under the service URL of the vCenter that holds them. Only the
' members and data classes that the plug-in uses are here.
Namespace VimApi

    Public Class ManagedObjectReference
        Public Value As String
        Public type As String
    End Class

    Public Class ServiceContent
    End Class

    Public Class DynamicProperty
        Public name As String
        Public val As Object
    End Class

    Public Class ObjectContent
        Public obj As ManagedObjectReference
        Public propSet As DynamicProperty()
    End Class

    Public Class PropertySpec
        Public type As String
        Public all As Boolean
        Public allSpecified As Boolean
        Public pathSet As String()
    End Class

    Public Class SelectionSpec
        Public name As String
    End Class

    Public Class TraversalSpec
        Inherits SelectionSpec
        Public type As String
        Public path As String
        Public skip As Boolean
        Public selectSet As SelectionSpec()
    End Class

    Public Class ObjectSpec
        Public obj As ManagedObjectReference
        Public skip As Boolean
        Public selectSet As SelectionSpec()
    End Class

    Public Class PropertyFilterSpec
        Public objectSet As ObjectSpec()
        Public propSet As PropertySpec()
    End Class

    Public Class VirtualMachineConfigInfo
    End Class

    Public Class GuestInfo
        Public ipAddress As String
    End Class

    Public Class VimService
        ' The vCenter servers in this process, by service URL, each with its managed objects and
        ' all their properties.
        Public Shared ReadOnly Servers As New Dictionary(Of String, List(Of ObjectContent))

        Public CookieContainer As CookieContainer
        Public Url As String

        Private Function Server() As List(Of ObjectContent)
            If Url Is Nothing OrElse Not Servers.ContainsKey(Url) Then
                Throw New WebException("No vCenter answers at " & Url)
            End If
            Return Servers(Url)
        End Function

        Public Function RetrieveServiceContent(ByVal _this As ManagedObjectReference) As ServiceContent
            Server()
            If _this.type <> "ServiceInstance" Then
                Throw New ArgumentException("ManagedObjectNotFound: " & _this.Value)
            End If
            Return New ServiceContent
        End Function

        ''' <summary>
        ''' For each ObjectSpec.obj, that object's properties: all of them when "all" is sent,
        ''' else those in pathSet. An object that the server does not hold faults.
        ''' </summary>
        Public Function RetrieveProperties(ByVal _this As ManagedObjectReference, ByVal specSet As PropertyFilterSpec()) As ObjectContent()
            Dim objects As List(Of ObjectContent) = Server()
            Dim result As New List(Of ObjectContent)
            For Each filter As PropertyFilterSpec In specSet
                For Each objSpec As ObjectSpec In filter.objectSet
                    Dim held As ObjectContent = objects.Find(Function(o) o.obj.Value = objSpec.obj.Value AndAlso o.obj.type = objSpec.obj.type)
                    If held Is Nothing Then
                        Throw New ArgumentException("ManagedObjectNotFound: " & objSpec.obj.Value)
                    End If
                    Dim props As New List(Of DynamicProperty)
                    For Each propSpec As PropertySpec In filter.propSet
                        If propSpec.type = held.obj.type Then
                            props.AddRange(held.propSet.Where(Function(p) (propSpec.allSpecified AndAlso propSpec.all) OrElse (propSpec.pathSet IsNot Nothing AndAlso propSpec.pathSet.Contains(p.name))))
                        End If
                    Next
                    result.Add(New ObjectContent With {.obj = held.obj, .propSet = props.ToArray()})
                Next
            Next
            Return result.ToArray()
        End Function
    End Class

End Namespace
