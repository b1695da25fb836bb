' Client proxy for a SOAP loyalty service, built on SoapHttpClientProtocol, with operations
' InvokePulse, InvokeBatchLoyalty, InvokeLoyalty and InvokeLoyaltyCompressed. Each synchronous
' call hands the operation name and an argument array to the base Invoke and returns the first
' result as a String. For InvokePulse, InvokeLoyalty and InvokeLoyaltyCompressed there is also an
' asynchronous path. The ...Async method passes a cached callback to the base InvokeAsync, whose
' completion handler wraps the outcome in a typed event-args object and raises the matching event.
' The shadowed Url and UseDefaultCredentials properties share a flag so that default credentials
' turned on automatically for a localhost service are dropped when the URL moves elsewhere.
Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace WSCalrevelLoyalty
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.1"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="CalrevelLoyaltySoap", [Namespace]:="http://tempuri.org/")>  _
    Public Class CalrevelLoyalty
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Completion callback for InvokePulseAsync, created on first use and reused for later
        ''' calls; the next two fields do the same for the other async operations.
        ''' </summary>
        Private InvokePulseOperationCompleted As System.Threading.SendOrPostCallback
        
        Private InvokeLoyaltyOperationCompleted As System.Threading.SendOrPostCallback
        
        Private InvokeLoyaltyCompressedOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' False only while default credentials were turned on automatically by the constructor;
        ''' only then may the Url setter switch them off again.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        '''<remarks/>
        Public Sub New()
            MyBase.New
            ' Goes through the shadowed Url setter below, not straight to the base property.
            Me.Url = "http://loyalty-server.example/visLoyalty/CalrevelLoyalty.asmx"
            ' A localhost URL on port 1024 or above gets default credentials automatically; any
            ' other URL marks the credential choice as already made, so the Url setter never
            ' changes it.
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                Me.UseDefaultCredentials = true
                ' Must come after the line above, because the shadowed UseDefaultCredentials
                ' setter has just set the flag to true; resetting it marks the credentials as
                ' automatic.
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        ''' <summary>
        ''' Shadows the base Url so that changing the endpoint can undo credentials that were
        ''' enabled automatically.
        ''' </summary>
        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                ' All three conditions are needed. Example: the proxy started on localhost port
                ' 8080 with automatic credentials and is moved to a remote host, so default
                ' credentials are turned off. A move to localhost port 9000 keeps them, and so
                ' does any move after the caller set them explicitly.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    ' Writes the base property directly so the explicit-choice flag stays false.
                    MyBase.UseDefaultCredentials = false
                End If
                MyBase.Url = value
            End Set
        End Property
        
        ''' <summary>
        ''' Shadows the base property so that any assignment by a caller counts as an explicit
        ''' choice that later Url changes will not override.
        ''' </summary>
        Public Shadows Property UseDefaultCredentials() As Boolean
            Get
                Return MyBase.UseDefaultCredentials
            End Get
            Set
                MyBase.UseDefaultCredentials = value
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        '''<remarks/>
        Public Event InvokePulseCompleted As InvokePulseCompletedEventHandler
        
        '''<remarks/>
        Public Event InvokeLoyaltyCompleted As InvokeLoyaltyCompletedEventHandler
        
        '''<remarks/>
        Public Event InvokeLoyaltyCompressedCompleted As InvokeLoyaltyCompressedCompletedEventHandler
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/InvokePulse", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function InvokePulse() As String
            ' New Object(-1) {} is an empty argument array, as InvokePulse takes no parameters;
            ' results(0) holds the single return value.
            Dim results() As Object = Me.Invoke("InvokePulse", New Object(-1) {})
            Return CType(results(0),String)
        End Function
        
        '''<remarks/>
        Public Function BeginInvokePulse(ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Starts the call without blocking; pass the returned IAsyncResult to EndInvokePulse
            ' to get the String result.
            Return Me.BeginInvoke("InvokePulse", New Object(-1) {}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Function EndInvokePulse(ByVal asyncResult As System.IAsyncResult) As String
            ' Finishes the call begun by BeginInvokePulse and takes its single return value.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),String)
        End Function
        
        '''<remarks/>
        Public Overloads Sub InvokePulseAsync()
            ' Calls the overload below with no user state.
            Me.InvokePulseAsync(Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub InvokePulseAsync(ByVal userState As Object)
            ' Creates the delegate only once, so every InvokePulseAsync call shares the same
            ' callback.
            If (Me.InvokePulseOperationCompleted Is Nothing) Then
                Me.InvokePulseOperationCompleted = AddressOf Me.OnInvokePulseOperationCompleted
            End If
            ' The base class calls the cached callback when the request finishes, passing an
            ' InvokeCompletedEventArgs with results, error, cancelled flag and user state.
            Me.InvokeAsync("InvokePulse", New Object(-1) {}, Me.InvokePulseOperationCompleted, userState)
        End Sub
        
        Private Sub OnInvokePulseOperationCompleted(ByVal arg As Object)
            ' InvokePulseCompletedEvent is the event's backing delegate; with no subscribers, the
            ' outcome of the call is discarded.
            If (Not (Me.InvokePulseCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Error and cancellation are passed on unchanged; the Result property of the new
                ' args checks them before returning data.
                RaiseEvent InvokePulseCompleted(Me, New InvokePulseCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/InvokeBatchLoyalty", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function InvokeBatchLoyalty(ByVal XMLMsgIn As String) As String
            ' Offered only as a synchronous call; the request string is the single SOAP parameter
            ' and results(0) is the response string.
            Dim results() As Object = Me.Invoke("InvokeBatchLoyalty", New Object() {XMLMsgIn})
            Return CType(results(0),String)
        End Function
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/InvokeLoyalty", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function InvokeLoyalty(ByVal XMLMsgIn As String) As String
            ' Sends the request string as the only parameter and returns the single string in the
            ' response.
            Dim results() As Object = Me.Invoke("InvokeLoyalty", New Object() {XMLMsgIn})
            Return CType(results(0),String)
        End Function
        
        '''<remarks/>
        Public Function BeginInvokeLoyalty(ByVal XMLMsgIn As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Pair with EndInvokeLoyalty using the returned IAsyncResult.
            Return Me.BeginInvoke("InvokeLoyalty", New Object() {XMLMsgIn}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Function EndInvokeLoyalty(ByVal asyncResult As System.IAsyncResult) As String
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),String)
        End Function
        
        '''<remarks/>
        Public Overloads Sub InvokeLoyaltyAsync(ByVal XMLMsgIn As String)
            ' Calls the overload below with no user state.
            Me.InvokeLoyaltyAsync(XMLMsgIn, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub InvokeLoyaltyAsync(ByVal XMLMsgIn As String, ByVal userState As Object)
            ' Creates the callback once; it is reused by later InvokeLoyaltyAsync calls.
            If (Me.InvokeLoyaltyOperationCompleted Is Nothing) Then
                Me.InvokeLoyaltyOperationCompleted = AddressOf Me.OnInvokeLoyaltyOperationCompleted
            End If
            Me.InvokeAsync("InvokeLoyalty", New Object() {XMLMsgIn}, Me.InvokeLoyaltyOperationCompleted, userState)
        End Sub
        
        Private Sub OnInvokeLoyaltyOperationCompleted(ByVal arg As Object)
            ' Nothing is raised when no handler is attached.
            If (Not (Me.InvokeLoyaltyCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent InvokeLoyaltyCompleted(Me, New InvokeLoyaltyCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/InvokeLoyaltyCompressed", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function InvokeLoyaltyCompressed(ByVal XMLMsgIn As String) As String
            ' Same shape as InvokeLoyalty but calls the InvokeLoyaltyCompressed operation; the
            ' strings are passed through as given.
            Dim results() As Object = Me.Invoke("InvokeLoyaltyCompressed", New Object() {XMLMsgIn})
            Return CType(results(0),String)
        End Function
        
        '''<remarks/>
        Public Function BeginInvokeLoyaltyCompressed(ByVal XMLMsgIn As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Pair with EndInvokeLoyaltyCompressed using the returned IAsyncResult.
            Return Me.BeginInvoke("InvokeLoyaltyCompressed", New Object() {XMLMsgIn}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Function EndInvokeLoyaltyCompressed(ByVal asyncResult As System.IAsyncResult) As String
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),String)
        End Function
        
        '''<remarks/>
        Public Overloads Sub InvokeLoyaltyCompressedAsync(ByVal XMLMsgIn As String)
            ' Calls the overload below with no user state.
            Me.InvokeLoyaltyCompressedAsync(XMLMsgIn, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub InvokeLoyaltyCompressedAsync(ByVal XMLMsgIn As String, ByVal userState As Object)
            ' Creates the callback once; it is reused by later InvokeLoyaltyCompressedAsync calls.
            If (Me.InvokeLoyaltyCompressedOperationCompleted Is Nothing) Then
                Me.InvokeLoyaltyCompressedOperationCompleted = AddressOf Me.OnInvokeLoyaltyCompressedOperationCompleted
            End If
            Me.InvokeAsync("InvokeLoyaltyCompressed", New Object() {XMLMsgIn}, Me.InvokeLoyaltyCompressedOperationCompleted, userState)
        End Sub
        
        Private Sub OnInvokeLoyaltyCompressedOperationCompleted(ByVal arg As Object)
            ' Raises the typed event only when a handler is attached.
            If (Not (Me.InvokeLoyaltyCompressedCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent InvokeLoyaltyCompressedCompleted(Me, New InvokeLoyaltyCompressedCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            ' Forwards to the base class, which cancels the pending async call started with this
            ' userState.
            MyBase.CancelAsync(userState)
        End Sub
        
        ''' <summary>
        ''' True only for host "localhost" in any letter case with a port of 1024 or higher. Host
        ''' localhost, port 8080 gives true; the same host on the default HTTP port 80 gives false.
        ''' A Nothing URL gives false, and a relative or malformed URL makes the Uri constructor
        ''' throw.
        ''' </summary>
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            Dim wsUri As System.Uri = New System.Uri(url)
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            Return false
        End Function
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.1")>  _
    Public Delegate Sub InvokePulseCompletedEventHandler(ByVal sender As Object, ByVal e As InvokePulseCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.1"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class InvokePulseCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Return values of the completed call; index 0 holds the String result.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' Friend, so only code in this assembly, such as the proxy's completion handler, creates
        ''' these args.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As String
            Get
                ' Throws if the call failed or was cancelled, so results are read only after a
                ' successful call.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.1")>  _
    Public Delegate Sub InvokeLoyaltyCompletedEventHandler(ByVal sender As Object, ByVal e As InvokeLoyaltyCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.1"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class InvokeLoyaltyCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Return values of the completed InvokeLoyalty call; index 0 is the response string.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As String
            Get
                ' Throws instead of returning data when the call failed or was cancelled.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.1")>  _
    Public Delegate Sub InvokeLoyaltyCompressedCompletedEventHandler(ByVal sender As Object, ByVal e As InvokeLoyaltyCompressedCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.1"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class InvokeLoyaltyCompressedCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Return values of the completed InvokeLoyaltyCompressed call; index 0 is the response
        ''' string.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As String
            Get
                ' Throws instead of returning data when the call failed or was cancelled.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
    
End Namespace
