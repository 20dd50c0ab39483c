' Client proxy for a SOAP ticket service. Each web method has a blocking form that calls Invoke
' and casts the first returned element. It also has an Async form that calls InvokeAsync and later
' raises a typed Completed event. In the async path a SendOrPostCallback is created on first use
' and stored; the base class calls it when the reply arrives, and it repackages
' InvokeCompletedEventArgs into the matching args class. The constructor reads the endpoint from
' application settings, and the shadowed Url and UseDefaultCredentials properties track whether
' default credentials were enabled automatically for a localhost endpoint, so the Url setter can
' turn them off again.
Option Strict On
Option Explicit On


Imports Cybetec
Namespace Global.TicketService
    
    ''' <summary>
    ''' The binding namespace is also the prefix of every SOAPAction string used by the methods
    ''' below, and both must match the service.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.112"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="TicketServiceSoap", [Namespace]:="http://velmelix.com/TicketService/")>  _
    Public Class TicketService
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Created lazily on the first ActivateContractAsync call and reused afterwards, so one
        ''' delegate serves every pending request.
        ''' </summary>
        Private ActivateContractOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Same lazy, shared callback for GetContractTicket.
        ''' </summary>
        Private GetContractTicketOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' True once the caller has set UseDefaultCredentials, or when the constructor found a
        ''' non-local endpoint. It is False only while the constructor's automatic localhost choice
        ''' is in force, which lets the Url setter undo that choice without overriding an explicit
        ''' one.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        '''<remarks/>
        Public Sub New()
            MyBase.New
            ' Goes through the shadowed Url setter, so the localhost check runs against the base
            ' URL before the settings value replaces it.
            Me.Url = My.MySettings.Default.Cybetec_Core_TicketService_TicketService
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                ' A localhost URL on a port such as 8080 gets the current Windows credentials
                ' automatically.
                Me.UseDefaultCredentials = true
                ' Must come after the line above, because the shadowed UseDefaultCredentials
                ' setter marks the choice as explicit. Resetting the flag records it as automatic.
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                ' Any other endpoint counts as explicitly configured, so later URL changes never
                ' alter the credentials setting.
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                ' Credentials are dropped only when all three hold: the current URL is local, the
                ' local choice was automatic, and the new URL is not local. Moving from
                ' localhost:8080 to a remote host on port 80 drops them; moving to localhost:9090
                ' keeps them.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    ' Uses MyBase so the flag stays False. Going through the shadowed property
                    ' would mark the change as explicit.
                    MyBase.UseDefaultCredentials = false
                End If
                ' Stored after the check, because the check needs the old value still in
                ' MyBase.Url.
                MyBase.Url = value
            End Set
        End Property
        
        Public Shadows Property UseDefaultCredentials() As Boolean
            Get
                Return MyBase.UseDefaultCredentials
            End Get
            Set
                MyBase.UseDefaultCredentials = value
                ' Any assignment, even of the current value, counts as explicit and permanently
                ' stops the Url setter from touching credentials.
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        '''<remarks/>
        Public Event ActivateContractCompleted As ActivateContractCompletedEventHandler
        
        '''<remarks/>
        Public Event GetContractTicketCompleted As GetContractTicketCompletedEventHandler
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://velmelix.com/TicketService/ActivateContract", RequestNamespace:="http://velmelix.com/TicketService/", ResponseNamespace:="http://velmelix.com/TicketService/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function ActivateContract(ByVal requestTicket As String) As String
            ' Blocks until the reply arrives, sending the request ticket as the single parameter.
            ' SOAP faults surface here as SoapException; otherwise element 0 is the string reply.
            Dim results() As Object = Me.Invoke("ActivateContract", New Object() {requestTicket})
            Return CType(results(0),String)
        End Function
        
        '''<remarks/>
        Public Overloads Sub ActivateContractAsync(ByVal requestTicket As String)
            ' Passes Nothing as user state, so the completion handler cannot tell this call apart
            ' from others by UserState.
            Me.ActivateContractAsync(requestTicket, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub ActivateContractAsync(ByVal requestTicket As String, ByVal userState As Object)
            If (Me.ActivateContractOperationCompleted Is Nothing) Then
                Me.ActivateContractOperationCompleted = AddressOf Me.OnActivateContractOperationCompleted
            End If
            ' Returns at once. The base class later calls the stored callback with
            ' InvokeCompletedEventArgs, posted through the synchronization context captured for
            ' this call.
            Me.InvokeAsync("ActivateContract", New Object() {requestTicket}, Me.ActivateContractOperationCompleted, userState)
        End Sub
        
        Private Sub OnActivateContractOperationCompleted(ByVal arg As Object)
            ' ActivateContractCompletedEvent is the hidden backing field VB creates for the event.
            ' With no subscriber, the reply is dropped without building args.
            If (Not (Me.ActivateContractCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Results may be Nothing after an error. The args class reads it only when Result
                ' is asked for, after rethrowing the error.
                RaiseEvent ActivateContractCompleted(Me, New ActivateContractCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://velmelix.com/TicketService/GetContractTicket", RequestNamespace:="http://velmelix.com/TicketService/", ResponseNamespace:="http://velmelix.com/TicketService/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetContractTicket(ByVal contractID As System.Guid) As String
            ' The Guid is the only parameter; element 0 of the reply is the ticket string.
            Dim results() As Object = Me.Invoke("GetContractTicket", New Object() {contractID})
            Return CType(results(0),String)
        End Function
        
        '''<remarks/>
        Public Overloads Sub GetContractTicketAsync(ByVal contractID As System.Guid)
            Me.GetContractTicketAsync(contractID, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub GetContractTicketAsync(ByVal contractID As System.Guid, ByVal userState As Object)
            ' Same lazy creation as for ActivateContract, kept in its own field.
            If (Me.GetContractTicketOperationCompleted Is Nothing) Then
                Me.GetContractTicketOperationCompleted = AddressOf Me.OnGetContractTicketOperationCompleted
            End If
            Me.InvokeAsync("GetContractTicket", New Object() {contractID}, Me.GetContractTicketOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetContractTicketOperationCompleted(ByVal arg As Object)
            ' Skips all work when no handler is attached.
            If (Not (Me.GetContractTicketCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetContractTicketCompleted(Me, New GetContractTicketCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            ' Cancels the pending async call that was started with this user state. Calls started
            ' through the overloads without a state pass Nothing.
            MyBase.CancelAsync(userState)
        End Sub
        
        ''' <summary>
        ''' Treats an endpoint as local when its host is localhost, ignoring case, and its port is
        ''' 1024 or more.
        ''' </summary>
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            ' Without a URL it returns False before any Uri is built.
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            ' Throws UriFormatException for a relative or malformed string, so the URL must be
            ' absolute.
            Dim wsUri As System.Uri = New System.Uri(url)
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            Return false
        End Function
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.112")>  _
    Public Delegate Sub ActivateContractCompletedEventHandler(ByVal sender As Object, ByVal e As ActivateContractCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.112"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class ActivateContractCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Same pattern as the RemotePortal args: errors and cancellation are rethrown before
        ''' element 0 is cast.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As String
            Get
                Me.RaiseExceptionIfNecessary
                ' String replies are returned as they are, and Nothing stays Nothing.
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.112")>  _
    Public Delegate Sub GetContractTicketCompletedEventHandler(ByVal sender As Object, ByVal e As GetContractTicketCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.112"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class GetContractTicketCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Results of GetContractTicket, held as the raw array until read.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As String
            Get
                Me.RaiseExceptionIfNecessary
                ' A Nothing reply reaches the caller as Nothing, not an empty string.
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
End Namespace
