' Acts as a SOAP client for a remote portal service. Through it a caller lists domains and sites,
' logs in and out, adds, removes, fixes, reloads or sets a default site, reads and inserts portal
' items as XML, changes or saves templates, and lists files. Each operation has three forms. The
' blocking method passes the operation name and a positional argument array to Invoke and casts
' the first result. The two Async overloads call InvokeAsync with a callback created once per
' operation. That callback turns the base class's InvokeCompletedEventArgs into a typed args
' object and raises the matching Completed event. The constructor loads the endpoint from
' application settings, and a flag records whether credentials were chosen by the caller or
' switched on automatically for a local endpoint.
Imports Cybetec
Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml

Namespace Global.RemotePortal
    
    ''' <summary>
    ''' The binding name here must match the one the SOAP method attributes below belong to.
    ''' DebuggerStepThrough makes the debugger step over these members. DesignerCategory "code"
    ''' keeps Visual Studio from opening the class in a component designer.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.112"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="PortalSoap", [Namespace]:="http://velmelix.com/webservices/")>  _
    Public Class Portal
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' There is one callback field per operation, fifteen in all. Each stays Nothing until the
        ''' first Async call of its operation creates it, and later calls reuse the same delegate.
        ''' </summary>
        Private DomainsOperationCompleted As System.Threading.SendOrPostCallback
        
        Private LoginOperationCompleted As System.Threading.SendOrPostCallback
        
        Private LogoutOperationCompleted As System.Threading.SendOrPostCallback
        
        Private SitesOperationCompleted As System.Threading.SendOrPostCallback
        
        Private AddSiteOperationCompleted As System.Threading.SendOrPostCallback
        
        Private RemoveSiteOperationCompleted As System.Threading.SendOrPostCallback
        
        Private FixSiteOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetPortalItemDataOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetPortalItemChildrenOperationCompleted As System.Threading.SendOrPostCallback
        
        Private InsertPortalItemOperationCompleted As System.Threading.SendOrPostCallback
        
        Private ChangeTemplateOperationCompleted As System.Threading.SendOrPostCallback
        
        Private SaveTemplateOperationCompleted As System.Threading.SendOrPostCallback
        
        Private ReloadSiteOperationCompleted As System.Threading.SendOrPostCallback
        
        Private FileAreaFileListOperationCompleted As System.Threading.SendOrPostCallback
        
        Private SetDefaultSiteOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' This flag is False only while default credentials were turned on by the constructor
        ''' because the configured endpoint was local. Any assignment through the shadowing
        ''' UseDefaultCredentials property, or a non-local starting URL, makes it True. After that
        ''' the Url setter never changes credentials again.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        ''' <summary>
        ''' Sets the endpoint first, then decides the credential mode from that endpoint, so the Url
        ''' setter runs before the flag has been given a value.
        ''' </summary>
        Public Sub New()
            MyBase.New
            ' The assignment goes through the shadowing Url property below, not straight to the
            ' base class, so the credential check in its setter takes part.
            Me.Url = Global.Cybetec.My.MySettings.Default.Cybetec_Core_RemotePortal_Portal
            ' A configured URL whose host is localhost on a port of 1024 or higher counts as
            ' local. In that case the proxy sends the current Windows credentials without being
            ' asked, and it marks that choice as automatic.
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                Me.UseDefaultCredentials = true
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                ' For a non-local starting endpoint, the credential setting counts as explicit.
                ' This keeps the Url setter from ever clearing it later.
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        ''' <summary>
        ''' Shadows, not Overrides, so this logic runs only when the object is used through a
        ''' Portal-typed reference. Code holding it as a SoapHttpClientProtocol reaches the base
        ''' property directly.
        ''' </summary>
        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                ' Credentials are cleared only when all three hold: the old URL was local, nobody
                ' set credentials explicitly, and the new URL is not local. For example, moving
                ' from localhost port 8080 to a remote host turns credentials off. Moving from
                ' localhost port 8080 to localhost port 9090 leaves them on.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    ' MyBase is used so that this automatic change does not set the explicit flag,
                    ' which the shadowing property would do.
                    MyBase.UseDefaultCredentials = false
                End If
                ' The base URL is assigned only after the test, because the test reads the
                ' previous value through MyBase.Url.
                MyBase.Url = value
            End Set
        End Property
        
        ''' <summary>
        ''' Writing through this property marks credentials as chosen by the caller. From then on,
        ''' Url changes leave them alone, even when the same value is written again.
        ''' </summary>
        Public Shadows Property UseDefaultCredentials() As Boolean
            Get
                Return MyBase.UseDefaultCredentials
            End Get
            Set
                MyBase.UseDefaultCredentials = value
                ' Once this is True, the automatic reset in the Url setter can no longer fire for
                ' this instance.
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        ''' <summary>
        ''' Each Completed event fires once per finished Async call of its operation. If no handler
        ''' is attached, the completion callback skips building the event args entirely.
        ''' </summary>
        Public Event DomainsCompleted As DomainsCompletedEventHandler
        
        Public Event LoginCompleted As LoginCompletedEventHandler
        
        Public Event LogoutCompleted As LogoutCompletedEventHandler
        
        Public Event SitesCompleted As SitesCompletedEventHandler
        
        Public Event AddSiteCompleted As AddSiteCompletedEventHandler
        
        Public Event RemoveSiteCompleted As RemoveSiteCompletedEventHandler
        
        Public Event FixSiteCompleted As FixSiteCompletedEventHandler
        
        Public Event GetPortalItemDataCompleted As GetPortalItemDataCompletedEventHandler
        
        Public Event GetPortalItemChildrenCompleted As GetPortalItemChildrenCompletedEventHandler
        
        Public Event InsertPortalItemCompleted As InsertPortalItemCompletedEventHandler
        
        Public Event ChangeTemplateCompleted As ChangeTemplateCompletedEventHandler
        
        Public Event SaveTemplateCompleted As SaveTemplateCompletedEventHandler
        
        Public Event ReloadSiteCompleted As ReloadSiteCompletedEventHandler
        
        Public Event FileAreaFileListCompleted As FileAreaFileListCompletedEventHandler
        
        Public Event SetDefaultSiteCompleted As SetDefaultSiteCompletedEventHandler
        
        ''' <summary>
        ''' The SOAP action, request and response namespaces, and document/literal wrapped style
        ''' must all match the service contract. Otherwise the server rejects the message or the
        ''' reply fails to deserialize.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://velmelix.com/webservices/Domains", RequestNamespace:="http://velmelix.com/webservices/", ResponseNamespace:="http://velmelix.com/webservices/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function Domains() As String()
            ' New Object(-1) {} is a zero-length array, because the upper bound -1 means no
            ' elements. The operation takes no parameters.
            Dim results() As Object = Me.Invoke("Domains", New Object(-1) {})
            ' The service's single return value comes back as element 0 of the results array and
            ' is cast to a string array.
            Return CType(results(0),String())
        End Function
        
        ''' <summary>
        ''' This overload passes Nothing as userState, so the call cannot later be singled out by
        ''' its own state object.
        ''' </summary>
        Public Overloads Sub DomainsAsync()
            Me.DomainsAsync(Nothing)
        End Sub
        
        Public Overloads Sub DomainsAsync(ByVal userState As Object)
            ' The callback is created lazily on first use and kept in the field, so repeated async
            ' calls share one delegate.
            If (Me.DomainsOperationCompleted Is Nothing) Then
                Me.DomainsOperationCompleted = AddressOf Me.OnDomainsOperationCompleted
            End If
            ' The base class runs the request in the background and reports completion through the
            ' stored callback, carrying userState along unchanged.
            Me.InvokeAsync("Domains", New Object(-1) {}, Me.DomainsOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Runs when an async Domains call finishes. arg is the InvokeCompletedEventArgs built by
        ''' the base class.
        ''' </summary>
        Private Sub OnDomainsOperationCompleted(ByVal arg As Object)
            ' DomainsCompletedEvent is the backing delegate Visual Basic creates for the
            ' DomainsCompleted event. It is Nothing when no handler is attached.
            If (Not (Me.DomainsCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The raw results array, any error, the cancelled flag and the caller's userState
                ' are all forwarded. Reading the typed result is left to the args class.
                RaiseEvent DomainsCompleted(Me, New DomainsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Login uses the same contract layout as the other operations, so its action and
        ''' namespaces must match the server too.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://velmelix.com/webservices/Login", RequestNamespace:="http://velmelix.com/webservices/", ResponseNamespace:="http://velmelix.com/webservices/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function Login(ByVal UserName As String, ByVal Password As String) As Boolean
            ' UserName and Password travel as the two wrapped parameters, in this order. Swapping
            ' them in the array would swap them on the wire.
            Dim results() As Object = Me.Invoke("Login", New Object() {UserName, Password})
            ' The server's answer is a single Boolean, taken from element 0 of the results.
            Return CType(results(0),Boolean)
        End Function
        
        Public Overloads Sub LoginAsync(ByVal UserName As String, ByVal Password As String)
            Me.LoginAsync(UserName, Password, Nothing)
        End Sub
        
        ''' <summary>
        ''' Uses the same argument order as the blocking Login, with the completion routed to
        ''' OnLoginOperationCompleted.
        ''' </summary>
        Public Overloads Sub LoginAsync(ByVal UserName As String, ByVal Password As String, ByVal userState As Object)
            If (Me.LoginOperationCompleted Is Nothing) Then
                Me.LoginOperationCompleted = AddressOf Me.OnLoginOperationCompleted
            End If
            Me.InvokeAsync("Login", New Object() {UserName, Password}, Me.LoginOperationCompleted, userState)
        End Sub
        
        Private Sub OnLoginOperationCompleted(ByVal arg As Object)
            ' LoginCompletedEvent being Nothing means no subscriber, so the result is dropped.
            If (Not (Me.LoginCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent LoginCompleted(Me, New LoginCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://velmelix.com/webservices/Logout", RequestNamespace:="http://velmelix.com/webservices/", ResponseNamespace:="http://velmelix.com/webservices/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Sub Logout()
            ' Logout returns nothing, so the results array from Invoke is ignored. Any fault still
            ' surfaces as an exception from Invoke.
            Me.Invoke("Logout", New Object(-1) {})
        End Sub
        
        Public Overloads Sub LogoutAsync()
            Me.LogoutAsync(Nothing)
        End Sub
        
        Public Overloads Sub LogoutAsync(ByVal userState As Object)
            If (Me.LogoutOperationCompleted Is Nothing) Then
                Me.LogoutOperationCompleted = AddressOf Me.OnLogoutOperationCompleted
            End If
            ' Sends an empty argument array, the same as the blocking Logout.
            Me.InvokeAsync("Logout", New Object(-1) {}, Me.LogoutOperationCompleted, userState)
        End Sub
        
        Private Sub OnLogoutOperationCompleted(ByVal arg As Object)
            If (Not (Me.LogoutCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Logout has no return value, so the plain AsyncCompletedEventArgs is enough. It
                ' carries only the error, the cancelled flag and userState, with no results array.
                RaiseEvent LogoutCompleted(Me, New System.ComponentModel.AsyncCompletedEventArgs(invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://velmelix.com/webservices/Sites", RequestNamespace:="http://velmelix.com/webservices/", ResponseNamespace:="http://velmelix.com/webservices/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function Sites(ByVal SiteDomain As String) As String()
            ' SiteDomain is the only parameter and is sent as element 0. The reply is a string
            ' array.
            Dim results() As Object = Me.Invoke("Sites", New Object() {SiteDomain})
            Return CType(results(0),String())
        End Function
        
        Public Overloads Sub SitesAsync(ByVal SiteDomain As String)
            Me.SitesAsync(SiteDomain, Nothing)
        End Sub
        
        Public Overloads Sub SitesAsync(ByVal SiteDomain As String, ByVal userState As Object)
            If (Me.SitesOperationCompleted Is Nothing) Then
                Me.SitesOperationCompleted = AddressOf Me.OnSitesOperationCompleted
            End If
            ' Uses a single-element argument array, matching the blocking Sites call.
            Me.InvokeAsync("Sites", New Object() {SiteDomain}, Me.SitesOperationCompleted, userState)
        End Sub
        
        Private Sub OnSitesOperationCompleted(ByVal arg As Object)
            If (Not (Me.SitesCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' SitesCompletedEventArgs receives the raw results array, from which the string
                ' array is meant to be read.
                RaiseEvent SitesCompleted(Me, New SitesCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://velmelix.com/webservices/AddSite", RequestNamespace:="http://velmelix.com/webservices/", ResponseNamespace:="http://velmelix.com/webservices/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function AddSite(ByVal SiteDomain As String, ByVal SiteName As String, ByVal CopySiteDomain As String, ByVal CopySiteName As String, ByVal CopySiteItemName As String, ByVal CopySiteUrl As String) As Boolean
            ' The six strings are sent positionally: target domain and name first, then the copy
            ' source's domain, name, item name and URL. The array order must match the parameter
            ' order the service expects.
            Dim results() As Object = Me.Invoke("AddSite", New Object() {SiteDomain, SiteName, CopySiteDomain, CopySiteName, CopySiteItemName, CopySiteUrl})
            Return CType(results(0),Boolean)
        End Function
        
        Public Overloads Sub AddSiteAsync(ByVal SiteDomain As String, ByVal SiteName As String, ByVal CopySiteDomain As String, ByVal CopySiteName As String, ByVal CopySiteItemName As String, ByVal CopySiteUrl As String)
            Me.AddSiteAsync(SiteDomain, SiteName, CopySiteDomain, CopySiteName, CopySiteItemName, CopySiteUrl, Nothing)
        End Sub
        
        Public Overloads Sub AddSiteAsync(ByVal SiteDomain As String, ByVal SiteName As String, ByVal CopySiteDomain As String, ByVal CopySiteName As String, ByVal CopySiteItemName As String, ByVal CopySiteUrl As String, ByVal userState As Object)
            If (Me.AddSiteOperationCompleted Is Nothing) Then
                Me.AddSiteOperationCompleted = AddressOf Me.OnAddSiteOperationCompleted
            End If
            ' Uses the same six-element argument order as the blocking AddSite. Reordering one
            ' without the other would send different values.
            Me.InvokeAsync("AddSite", New Object() {SiteDomain, SiteName, CopySiteDomain, CopySiteName, CopySiteItemName, CopySiteUrl}, Me.AddSiteOperationCompleted, userState)
        End Sub
        
        Private Sub OnAddSiteOperationCompleted(ByVal arg As Object)
            If (Not (Me.AddSiteCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' AddSite reports success as a Boolean, passed on inside the results array.
                RaiseEvent AddSiteCompleted(Me, New AddSiteCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://velmelix.com/webservices/RemoveSite", RequestNamespace:="http://velmelix.com/webservices/", ResponseNamespace:="http://velmelix.com/webservices/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function RemoveSite(ByVal SiteDomain As String, ByVal SiteName As String) As Boolean
            ' A domain and site name pair identifies the site, the same pattern used by FixSite,
            ' ReloadSite and SetDefaultSite.
            Dim results() As Object = Me.Invoke("RemoveSite", New Object() {SiteDomain, SiteName})
            Return CType(results(0),Boolean)
        End Function
        
        Public Overloads Sub RemoveSiteAsync(ByVal SiteDomain As String, ByVal SiteName As String)
            Me.RemoveSiteAsync(SiteDomain, SiteName, Nothing)
        End Sub
        
        Public Overloads Sub RemoveSiteAsync(ByVal SiteDomain As String, ByVal SiteName As String, ByVal userState As Object)
            If (Me.RemoveSiteOperationCompleted Is Nothing) Then
                Me.RemoveSiteOperationCompleted = AddressOf Me.OnRemoveSiteOperationCompleted
            End If
            ' Same two-element argument array as the blocking RemoveSite.
            Me.InvokeAsync("RemoveSite", New Object() {SiteDomain, SiteName}, Me.RemoveSiteOperationCompleted, userState)
        End Sub
        
        Private Sub OnRemoveSiteOperationCompleted(ByVal arg As Object)
            If (Not (Me.RemoveSiteCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Forwards the results array along with the error and cancellation state of the
                ' async RemoveSite call.
                RaiseEvent RemoveSiteCompleted(Me, New RemoveSiteCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://velmelix.com/webservices/FixSite", RequestNamespace:="http://velmelix.com/webservices/", ResponseNamespace:="http://velmelix.com/webservices/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function FixSite(ByVal SiteDomain As String, ByVal SiteName As String) As Boolean
            ' Sends SiteDomain and SiteName and reads a Boolean reply.
            Dim results() As Object = Me.Invoke("FixSite", New Object() {SiteDomain, SiteName})
            Return CType(results(0),Boolean)
        End Function
        
        Public Overloads Sub FixSiteAsync(ByVal SiteDomain As String, ByVal SiteName As String)
            Me.FixSiteAsync(SiteDomain, SiteName, Nothing)
        End Sub
        
        Public Overloads Sub FixSiteAsync(ByVal SiteDomain As String, ByVal SiteName As String, ByVal userState As Object)
            If (Me.FixSiteOperationCompleted Is Nothing) Then
                Me.FixSiteOperationCompleted = AddressOf Me.OnFixSiteOperationCompleted
            End If
            ' Asynchronous form of FixSite, with completion routed to OnFixSiteOperationCompleted.
            Me.InvokeAsync("FixSite", New Object() {SiteDomain, SiteName}, Me.FixSiteOperationCompleted, userState)
        End Sub
        
        Private Sub OnFixSiteOperationCompleted(ByVal arg As Object)
            If (Not (Me.FixSiteCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Raised only when a FixSiteCompleted handler is attached.
                RaiseEvent FixSiteCompleted(Me, New FixSiteCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://velmelix.com/webservices/GetPortalItemData", RequestNamespace:="http://velmelix.com/webservices/", ResponseNamespace:="http://velmelix.com/webservices/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetPortalItemData(ByVal SiteDomain As String, ByVal SiteName As String, ByVal ItemName As String, ByVal IncludeChildren As Boolean, ByVal InheritedSettings As Boolean) As System.Xml.XmlNode
            ' The two Booleans travel as the fourth and fifth parameters after the three strings.
            ' The reply is deserialized as a raw XmlNode instead of a typed object.
            Dim results() As Object = Me.Invoke("GetPortalItemData", New Object() {SiteDomain, SiteName, ItemName, IncludeChildren, InheritedSettings})
            ' The cast yields whatever XML element the service returned, so callers navigate it
            ' themselves.
            Return CType(results(0),System.Xml.XmlNode)
        End Function
        
        Public Overloads Sub GetPortalItemDataAsync(ByVal SiteDomain As String, ByVal SiteName As String, ByVal ItemName As String, ByVal IncludeChildren As Boolean, ByVal InheritedSettings As Boolean)
            Me.GetPortalItemDataAsync(SiteDomain, SiteName, ItemName, IncludeChildren, InheritedSettings, Nothing)
        End Sub
        
        Public Overloads Sub GetPortalItemDataAsync(ByVal SiteDomain As String, ByVal SiteName As String, ByVal ItemName As String, ByVal IncludeChildren As Boolean, ByVal InheritedSettings As Boolean, ByVal userState As Object)
            If (Me.GetPortalItemDataOperationCompleted Is Nothing) Then
                Me.GetPortalItemDataOperationCompleted = AddressOf Me.OnGetPortalItemDataOperationCompleted
            End If
            ' Five-element argument array in the same order as the blocking GetPortalItemData.
            Me.InvokeAsync("GetPortalItemData", New Object() {SiteDomain, SiteName, ItemName, IncludeChildren, InheritedSettings}, Me.GetPortalItemDataOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetPortalItemDataOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetPortalItemDataCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The XmlNode result sits in element 0 of the forwarded results array.
                RaiseEvent GetPortalItemDataCompleted(Me, New GetPortalItemDataCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://velmelix.com/webservices/GetPortalItemChildren", RequestNamespace:="http://velmelix.com/webservices/", ResponseNamespace:="http://velmelix.com/webservices/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetPortalItemChildren(ByVal SiteDomain As String, ByVal SiteName As String, ByVal ItemName As String) As String()
            ' ItemName names the item within the site whose children are requested. The reply is a
            ' string array.
            Dim results() As Object = Me.Invoke("GetPortalItemChildren", New Object() {SiteDomain, SiteName, ItemName})
            Return CType(results(0),String())
        End Function
        
        Public Overloads Sub GetPortalItemChildrenAsync(ByVal SiteDomain As String, ByVal SiteName As String, ByVal ItemName As String)
            Me.GetPortalItemChildrenAsync(SiteDomain, SiteName, ItemName, Nothing)
        End Sub
        
        Public Overloads Sub GetPortalItemChildrenAsync(ByVal SiteDomain As String, ByVal SiteName As String, ByVal ItemName As String, ByVal userState As Object)
            If (Me.GetPortalItemChildrenOperationCompleted Is Nothing) Then
                Me.GetPortalItemChildrenOperationCompleted = AddressOf Me.OnGetPortalItemChildrenOperationCompleted
            End If
            ' Three-element argument array, matching the blocking GetPortalItemChildren.
            Me.InvokeAsync("GetPortalItemChildren", New Object() {SiteDomain, SiteName, ItemName}, Me.GetPortalItemChildrenOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetPortalItemChildrenOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetPortalItemChildrenCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Forwards the raw results to GetPortalItemChildrenCompletedEventArgs.
                RaiseEvent GetPortalItemChildrenCompleted(Me, New GetPortalItemChildrenCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://velmelix.com/webservices/InsertPortalItem", RequestNamespace:="http://velmelix.com/webservices/", ResponseNamespace:="http://velmelix.com/webservices/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function InsertPortalItem(ByVal SiteDomain As String, ByVal SiteName As String, ByVal ItemRootName As String, ByVal Item As System.Xml.XmlNode) As Boolean
            ' Item is an XmlNode sent as the fourth parameter, so its XML is placed into the
            ' request body as the argument.
            Dim results() As Object = Me.Invoke("InsertPortalItem", New Object() {SiteDomain, SiteName, ItemRootName, Item})
            Return CType(results(0),Boolean)
        End Function
        
        Public Overloads Sub InsertPortalItemAsync(ByVal SiteDomain As String, ByVal SiteName As String, ByVal ItemRootName As String, ByVal Item As System.Xml.XmlNode)
            Me.InsertPortalItemAsync(SiteDomain, SiteName, ItemRootName, Item, Nothing)
        End Sub
        
        Public Overloads Sub InsertPortalItemAsync(ByVal SiteDomain As String, ByVal SiteName As String, ByVal ItemRootName As String, ByVal Item As System.Xml.XmlNode, ByVal userState As Object)
            If (Me.InsertPortalItemOperationCompleted Is Nothing) Then
                Me.InsertPortalItemOperationCompleted = AddressOf Me.OnInsertPortalItemOperationCompleted
            End If
            ' Passes the XmlNode by reference into the argument array. Changing it before the
            ' request is serialized in the background would change what is sent.
            Me.InvokeAsync("InsertPortalItem", New Object() {SiteDomain, SiteName, ItemRootName, Item}, Me.InsertPortalItemOperationCompleted, userState)
        End Sub
        
        Private Sub OnInsertPortalItemOperationCompleted(ByVal arg As Object)
            If (Not (Me.InsertPortalItemCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The Boolean reply is forwarded inside the results array.
                RaiseEvent InsertPortalItemCompleted(Me, New InsertPortalItemCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://velmelix.com/webservices/ChangeTemplate", RequestNamespace:="http://velmelix.com/webservices/", ResponseNamespace:="http://velmelix.com/webservices/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function ChangeTemplate(ByVal SiteDomain As String, ByVal SiteName As String, ByVal TemplateResUrl As String) As Boolean
            ' TemplateResUrl is the third parameter after the site's domain and name. The reply is
            ' a Boolean.
            Dim results() As Object = Me.Invoke("ChangeTemplate", New Object() {SiteDomain, SiteName, TemplateResUrl})
            Return CType(results(0),Boolean)
        End Function
        
        Public Overloads Sub ChangeTemplateAsync(ByVal SiteDomain As String, ByVal SiteName As String, ByVal TemplateResUrl As String)
            Me.ChangeTemplateAsync(SiteDomain, SiteName, TemplateResUrl, Nothing)
        End Sub
        
        Public Overloads Sub ChangeTemplateAsync(ByVal SiteDomain As String, ByVal SiteName As String, ByVal TemplateResUrl As String, ByVal userState As Object)
            If (Me.ChangeTemplateOperationCompleted Is Nothing) Then
                Me.ChangeTemplateOperationCompleted = AddressOf Me.OnChangeTemplateOperationCompleted
            End If
            ' Same three-element argument order as the blocking ChangeTemplate.
            Me.InvokeAsync("ChangeTemplate", New Object() {SiteDomain, SiteName, TemplateResUrl}, Me.ChangeTemplateOperationCompleted, userState)
        End Sub
        
        Private Sub OnChangeTemplateOperationCompleted(ByVal arg As Object)
            If (Not (Me.ChangeTemplateCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Raised only when a ChangeTemplateCompleted handler is attached.
                RaiseEvent ChangeTemplateCompleted(Me, New ChangeTemplateCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://velmelix.com/webservices/SaveTemplate", RequestNamespace:="http://velmelix.com/webservices/", ResponseNamespace:="http://velmelix.com/webservices/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function SaveTemplate(ByVal SiteDomain As String, ByVal SiteName As String, ByVal TemplateResUrl As String) As Boolean
            ' Same parameter shape as ChangeTemplate but a different SOAP action, so only the
            ' operation name and action string tell the two apart.
            Dim results() As Object = Me.Invoke("SaveTemplate", New Object() {SiteDomain, SiteName, TemplateResUrl})
            Return CType(results(0),Boolean)
        End Function
        
        Public Overloads Sub SaveTemplateAsync(ByVal SiteDomain As String, ByVal SiteName As String, ByVal TemplateResUrl As String)
            Me.SaveTemplateAsync(SiteDomain, SiteName, TemplateResUrl, Nothing)
        End Sub
        
        Public Overloads Sub SaveTemplateAsync(ByVal SiteDomain As String, ByVal SiteName As String, ByVal TemplateResUrl As String, ByVal userState As Object)
            If (Me.SaveTemplateOperationCompleted Is Nothing) Then
                Me.SaveTemplateOperationCompleted = AddressOf Me.OnSaveTemplateOperationCompleted
            End If
            ' The operation name "SaveTemplate" must match the method name carrying the SOAP
            ' attribute, because the base class looks up its serialization details by that name.
            Me.InvokeAsync("SaveTemplate", New Object() {SiteDomain, SiteName, TemplateResUrl}, Me.SaveTemplateOperationCompleted, userState)
        End Sub
        
        Private Sub OnSaveTemplateOperationCompleted(ByVal arg As Object)
            If (Not (Me.SaveTemplateCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Forwards the results, error, cancellation state and userState of the async
                ' SaveTemplate call.
                RaiseEvent SaveTemplateCompleted(Me, New SaveTemplateCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://velmelix.com/webservices/ReloadSite", RequestNamespace:="http://velmelix.com/webservices/", ResponseNamespace:="http://velmelix.com/webservices/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function ReloadSite(ByVal SiteDomain As String, ByVal SiteName As String) As Boolean
            ' Sends the site's domain and name and reads a Boolean reply.
            Dim results() As Object = Me.Invoke("ReloadSite", New Object() {SiteDomain, SiteName})
            Return CType(results(0),Boolean)
        End Function
        
        Public Overloads Sub ReloadSiteAsync(ByVal SiteDomain As String, ByVal SiteName As String)
            Me.ReloadSiteAsync(SiteDomain, SiteName, Nothing)
        End Sub
        
        Public Overloads Sub ReloadSiteAsync(ByVal SiteDomain As String, ByVal SiteName As String, ByVal userState As Object)
            If (Me.ReloadSiteOperationCompleted Is Nothing) Then
                Me.ReloadSiteOperationCompleted = AddressOf Me.OnReloadSiteOperationCompleted
            End If
            ' Asynchronous form of ReloadSite, with completion routed to
            ' OnReloadSiteOperationCompleted.
            Me.InvokeAsync("ReloadSite", New Object() {SiteDomain, SiteName}, Me.ReloadSiteOperationCompleted, userState)
        End Sub
        
        Private Sub OnReloadSiteOperationCompleted(ByVal arg As Object)
            If (Not (Me.ReloadSiteCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Raised only when a ReloadSiteCompleted handler is attached.
                RaiseEvent ReloadSiteCompleted(Me, New ReloadSiteCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://velmelix.com/webservices/FileAreaFileList", RequestNamespace:="http://velmelix.com/webservices/", ResponseNamespace:="http://velmelix.com/webservices/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function FileAreaFileList(ByVal ResUrl As String, ByVal Filter As String, ByVal SubDirs As Boolean) As System.Data.DataSet
            ' Unlike the other operations, which identify a site by domain and name, this one
            ' addresses a location by ResUrl. SubDirs is sent as the third parameter, and the
            ' reply is deserialized into a DataSet.
            Dim results() As Object = Me.Invoke("FileAreaFileList", New Object() {ResUrl, Filter, SubDirs})
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        Public Overloads Sub FileAreaFileListAsync(ByVal ResUrl As String, ByVal Filter As String, ByVal SubDirs As Boolean)
            Me.FileAreaFileListAsync(ResUrl, Filter, SubDirs, Nothing)
        End Sub
        
        Public Overloads Sub FileAreaFileListAsync(ByVal ResUrl As String, ByVal Filter As String, ByVal SubDirs As Boolean, ByVal userState As Object)
            If (Me.FileAreaFileListOperationCompleted Is Nothing) Then
                Me.FileAreaFileListOperationCompleted = AddressOf Me.OnFileAreaFileListOperationCompleted
            End If
            ' Three-element argument array in the same order as the blocking FileAreaFileList.
            Me.InvokeAsync("FileAreaFileList", New Object() {ResUrl, Filter, SubDirs}, Me.FileAreaFileListOperationCompleted, userState)
        End Sub
        
        Private Sub OnFileAreaFileListOperationCompleted(ByVal arg As Object)
            If (Not (Me.FileAreaFileListCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The DataSet result arrives in element 0 of the forwarded results array.
                RaiseEvent FileAreaFileListCompleted(Me, New FileAreaFileListCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://velmelix.com/webservices/SetDefaultSite", RequestNamespace:="http://velmelix.com/webservices/", ResponseNamespace:="http://velmelix.com/webservices/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function SetDefaultSite(ByVal SiteDomain As String, ByVal SiteName As String) As Boolean
            ' Sends the site's domain and name and reads a Boolean reply.
            Dim results() As Object = Me.Invoke("SetDefaultSite", New Object() {SiteDomain, SiteName})
            Return CType(results(0),Boolean)
        End Function
        
        Public Overloads Sub SetDefaultSiteAsync(ByVal SiteDomain As String, ByVal SiteName As String)
            Me.SetDefaultSiteAsync(SiteDomain, SiteName, Nothing)
        End Sub
        
        Public Overloads Sub SetDefaultSiteAsync(ByVal SiteDomain As String, ByVal SiteName As String, ByVal userState As Object)
            If (Me.SetDefaultSiteOperationCompleted Is Nothing) Then
                Me.SetDefaultSiteOperationCompleted = AddressOf Me.OnSetDefaultSiteOperationCompleted
            End If
            ' Asynchronous form of SetDefaultSite.
            Me.InvokeAsync("SetDefaultSite", New Object() {SiteDomain, SiteName}, Me.SetDefaultSiteOperationCompleted, userState)
        End Sub
        
        Private Sub OnSetDefaultSiteOperationCompleted(ByVal arg As Object)
            If (Not (Me.SetDefaultSiteCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Raised only when a SetDefaultSiteCompleted handler is attached.
                RaiseEvent SetDefaultSiteCompleted(Me, New SetDefaultSiteCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Cancels the pending async call that was started with this same userState object. Calls
        ''' started through the overloads without a userState passed Nothing, so they cannot be
        ''' matched by a distinct state object here.
        ''' </summary>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            MyBase.CancelAsync(userState)
        End Sub
        
        ''' <summary>
        ''' Decides whether a URL points to a local development server: host literally localhost, in
        ''' any letter case, and a port of 1024 or higher. The constructor uses it for the initial
        ''' URL, and the Url setter uses it for both the old and the new URL.
        ''' </summary>
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            ' Nothing or the empty string counts as not local, so an unset URL never triggers
            ' automatic credentials.
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            ' The Uri constructor throws for text that is not an absolute URI. The exception then
            ' escapes from the constructor or the Url setter that called this method.
            Dim wsUri As System.Uri = New System.Uri(url)
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            Return false
        End Function
    End Class
    
End Namespace
