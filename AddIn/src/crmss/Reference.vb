' Acts as a SOAP client proxy for a web service with two operations, Request and GetWired. Each
' operation has a blocking call, a Begin/End pair and an event-based Async form. Every form packs
' its arguments into an Object array in parameter order, hands it with the operation name to
' SoapHttpClientProtocol's Invoke, BeginInvoke or InvokeAsync, and casts the first result element
' to String. The Async forms create a SendOrPostCallback on first use; that callback wraps the
' results in a typed AsyncCompletedEventArgs subclass and raises the matching event. Option Strict
' Off is what lets the constructor use Integer lengths directly as If conditions.
Option Strict Off
Option Explicit On

Namespace crmss
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.42"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="xDataLinkSoap", [Namespace]:="http://www.sydador.com/xDataLink/")>  _
    Public Class xDataLink
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Holds the completion callback for RequestAsync. It is created on the first call and
        ''' reused afterwards.
        ''' </summary>
        Private RequestOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetWiredOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Becomes True once a caller assigns UseDefaultCredentials through this class. After that,
        ''' the Url setter no longer changes the base setting.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        ''' <summary>
        ''' The Url assignment goes through the overloaded setter below. The base Url is not yet set
        ''' at that point, so IsLocalFileSystemWebService returns False and credentials are left as
        ''' set on the line before.
        ''' </summary>
        Public Sub New(ByVal Url As String)
            MyBase.New
            Me.Credentials = System.Net.CredentialCache.DefaultCredentials
            Me.Url = Url
        End Sub
        
        ''' <summary>
        ''' Length is Integer, so under Option Strict Off any non-zero length counts as True. For
        ''' example, userName "" gives Length 0, and the proxy uses DefaultCredentials instead of a
        ''' NetworkCredential.
        ''' </summary>
        Public Sub New(ByVal Url As String, Host As String, Port As Integer, userName As String, Password As String)
            MyClass.New(Url)
            Try
                Proxy = New System.Net.WebProxy(Host, Port)
                If userName.Length Then
                    Proxy.Credentials = New System.Net.NetworkCredential(userName, Password)
                Else
                    Proxy.Credentials = System.Net.CredentialCache.DefaultCredentials
                End If
            Catch e As Exception
                ' If any step above throws, a non-empty Host re-raises the error. An empty Host
                ' falls back to the system default proxy instead.
                If Host.Length Then
                    Throw e
                Else
                    Proxy = System.Net.WebProxy.GetDefaultProxy
                    ' The default proxy may be Nothing, so credentials are set only when one
                    ' exists.
                    If Not Proxy Is Nothing Then
                        Proxy.Credentials = System.Net.CredentialCache.DefaultCredentials
                    End If
                End If
            End Try
        End Sub
        
        Public Overloads Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    MyBase.UseDefaultCredentials = false
                End If
                MyBase.Url = value
            End Set
        End Property
        
        Public Overloads Property UseDefaultCredentials() As Boolean
            Get
                Return MyBase.UseDefaultCredentials
            End Get
            Set
                MyBase.UseDefaultCredentials = value
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        Public Event RequestCompleted As RequestCompletedEventHandler
        
        Public Event GetWiredCompleted As GetWiredCompletedEventHandler
        
        ''' <summary>
        ''' Document/literal with wrapped parameters: the SOAP body element is named after the
        ''' operation in the given namespace and wraps each parameter as a child element.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.sydador.com/xDataLink/Request", RequestNamespace:="http://www.sydador.com/xDataLink/", ResponseNamespace:="http://www.sydador.com/xDataLink/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function Request(ByVal XMLData As String) As String
            ' The string passed to Invoke must match this method's name so the SOAP attributes are
            ' found. results(0) holds the operation's return value.
            Dim results() As Object = Me.Invoke("Request", New Object() {XMLData})
            Return CType(results(0),String)
        End Function
        
        ''' <summary>
        ''' The IAsyncResult returned here must be passed to EndRequest to collect the result or any
        ''' exception.
        ''' </summary>
        Public Function BeginRequest(ByVal XMLData As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("Request", New Object() {XMLData}, callback, asyncState)
        End Function
        
        Public Function EndRequest(ByVal asyncResult As System.IAsyncResult) As String
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),String)
        End Function
        
        ''' <summary>
        ''' Forwards with a Nothing userState, so this call cannot be told apart from other
        ''' Nothing-state calls in the completion event or in CancelAsync.
        ''' </summary>
        Public Overloads Sub RequestAsync(ByVal XMLData As String)
            Me.RequestAsync(XMLData, Nothing)
        End Sub
        
        Public Overloads Sub RequestAsync(ByVal XMLData As String, ByVal userState As Object)
            If (Me.RequestOperationCompleted Is Nothing) Then
                Me.RequestOperationCompleted = AddressOf Me.OnRequestOperationCompleted
            End If
            ' userState comes back in the completion event arguments and is the key CancelAsync
            ' uses to cancel this call.
            Me.InvokeAsync("Request", New Object() {XMLData}, Me.RequestOperationCompleted, userState)
        End Sub
        
        Private Sub OnRequestOperationCompleted(ByVal arg As Object)
            ' RequestCompletedEvent is the backing delegate field of the RequestCompleted event,
            ' so the event arguments are only built when handlers are attached.
            If (Not (Me.RequestCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Error and Cancelled are passed through, and reading Result on the arguments
                ' throws in either case.
                RaiseEvent RequestCompleted(Me, New RequestCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.sydador.com/xDataLink/GetWired", RequestNamespace:="http://www.sydador.com/xDataLink/", ResponseNamespace:="http://www.sydador.com/xDataLink/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetWired(ByVal SourceName As String, ByVal SchemeName As String, ByVal RequestType As String, ByVal Password As String, ByVal ServerName As String) As String
            ' The array order must match the parameter order the service expects, because elements
            ' are serialized in that sequence.
            Dim results() As Object = Me.Invoke("GetWired", New Object() {SourceName, SchemeName, RequestType, Password, ServerName})
            Return CType(results(0),String)
        End Function
        
        Public Function BeginGetWired(ByVal SourceName As String, ByVal SchemeName As String, ByVal RequestType As String, ByVal Password As String, ByVal ServerName As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Pair this with EndGetWired, passing it the returned IAsyncResult.
            Return Me.BeginInvoke("GetWired", New Object() {SourceName, SchemeName, RequestType, Password, ServerName}, callback, asyncState)
        End Function
        
        Public Function EndGetWired(ByVal asyncResult As System.IAsyncResult) As String
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub GetWiredAsync(ByVal SourceName As String, ByVal SchemeName As String, ByVal RequestType As String, ByVal Password As String, ByVal ServerName As String)
            Me.GetWiredAsync(SourceName, SchemeName, RequestType, Password, ServerName, Nothing)
        End Sub
        
        Public Overloads Sub GetWiredAsync(ByVal SourceName As String, ByVal SchemeName As String, ByVal RequestType As String, ByVal Password As String, ByVal ServerName As String, ByVal userState As Object)
            ' Lazily creates the GetWired completion callback, following the same pattern as
            ' RequestAsync.
            If (Me.GetWiredOperationCompleted Is Nothing) Then
                Me.GetWiredOperationCompleted = AddressOf Me.OnGetWiredOperationCompleted
            End If
            Me.InvokeAsync("GetWired", New Object() {SourceName, SchemeName, RequestType, Password, ServerName}, Me.GetWiredOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetWiredOperationCompleted(ByVal arg As Object)
            ' The check skips building event arguments when GetWiredCompleted has no handlers.
            If (Not (Me.GetWiredCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetWiredCompleted(Me, New GetWiredCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Forwards to the base class, which cancels a pending InvokeAsync call started with the
        ''' same userState.
        ''' </summary>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            MyBase.CancelAsync(userState)
        End Sub
        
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
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.42"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class RequestCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Stores the raw results array from the invocation. Only its first element is read.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As String
            Get
                ' Throws if the call failed or was cancelled, so results(0) is read only after a
                ' successful call.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.42"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class GetWiredCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Stores the GetWired results array as received. Result reads element zero.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As String
            Get
                ' Throws for a failed or cancelled GetWired call before the string result is read.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
End Namespace

Namespace crmss
    
    ''' <summary>
    ''' Handler signature for RequestCompleted, which receives the typed arguments whose Result
    ''' holds the returned string.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.42")>  _
    Public Delegate Sub RequestCompletedEventHandler(ByVal sender As Object, ByVal e As RequestCompletedEventArgs)
    
    ''' <summary>
    ''' Handler signature for GetWiredCompleted, used in the same way as
    ''' RequestCompletedEventHandler.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.42")>  _
    Public Delegate Sub GetWiredCompletedEventHandler(ByVal sender As Object, ByVal e As GetWiredCompletedEventArgs)
End Namespace
