' Calls a remote SOAP service over HTTP and exposes seven string-returning operations as both
' blocking calls and event-based asynchronous calls. Each blocking function passes its operation
' name and arguments to the base Invoke and returns the first result as a string. Each
' asynchronous call passes the same data to InvokeAsync along with a completion callback that is
' created once and then reused. That callback wraps the outcome in an operation-specific event
' args class and raises the matching Completed event. The constructor reads the endpoint from
' settings, and the shadowed Url and UseDefaultCredentials properties track whether credentials
' were chosen explicitly, so a default granted for a local endpoint is dropped when the address
' moves elsewhere.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace se.ralvitra.dataservice
    
    ''' <summary>
    ''' The binding attribute fixes the XML namespace that every operation's request and response
    ''' elements use, so it must match the service description exactly or the server will not
    ''' recognise the messages.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1099.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="entreserviceSoap", [Namespace]:="http://entreservice.ixnevo.se")>  _
    Public Class entreservice
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Each of these callback fields stays Nothing until the first asynchronous call of its
        ''' operation, then holds the same delegate for the life of the proxy.
        ''' </summary>
        Private GetBawebRetOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetBawebErrOperationCompleted As System.Threading.SendOrPostCallback
        
        Private badbwebstp004OperationCompleted As System.Threading.SendOrPostCallback
        
        Private ValidateOperationCompleted As System.Threading.SendOrPostCallback
        
        Private Tokenbadbwebstp004OperationCompleted As System.Threading.SendOrPostCallback
        
        Private TokenValidateOperationCompleted As System.Threading.SendOrPostCallback
        
        Private MNbadbwebstp004OperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' True once credentials count as decided: either the caller set UseDefaultCredentials, or
        ''' the constructor found the endpoint not to be local; while False, a move away from a
        ''' local endpoint resets the credentials.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        ''' <summary>
        ''' The order matters here: Url is assigned first through the shadowed setter, and at that
        ''' moment MyBase.Url is still Nothing, so the setter's local check is False and it only
        ''' stores the address.
        ''' </summary>
        Public Sub New()
            MyBase.New
            Me.Url = My.MySettings.Default.ClassLibrary1_se_ralvitra_dataservice_entreservice
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                ' Going through the shadowed setter sets useDefaultCredentialsSetExplicitly to
                ' True as a side effect, so the next line must come after it to mark the choice as
                ' automatic again.
                Me.UseDefaultCredentials = true
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                ' Any non-local endpoint counts as an explicit decision, so later Url changes
                ' never touch the credentials of such a proxy.
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        ''' <summary>
        ''' Hides the base Url so that a change of address can undo credentials that were switched
        ''' on only because the old address was local.
        ''' </summary>
        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    MyBase.UseDefaultCredentials = false
                End If
                ' The address is stored only after the test, because the test reads the old value
                ' from MyBase.Url.
                MyBase.Url = value
            End Set
        End Property
        
        ''' <summary>
        ''' Hides the base property so that any assignment, even one that repeats the current value,
        ''' marks the credentials as chosen by the caller and stops the Url setter from resetting
        ''' them.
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
        
        ''' <summary>
        ''' Each event is raised only from its private completion handler after the matching Async
        ''' call finishes, and a handler receives the proxy as the sender.
        ''' </summary>
        Public Event GetBawebRetCompleted As GetBawebRetCompletedEventHandler
        
        Public Event GetBawebErrCompleted As GetBawebErrCompletedEventHandler
        
        Public Event badbwebstp004Completed As badbwebstp004CompletedEventHandler
        
        Public Event ValidateCompleted As ValidateCompletedEventHandler
        
        Public Event Tokenbadbwebstp004Completed As Tokenbadbwebstp004CompletedEventHandler
        
        Public Event TokenValidateCompleted As TokenValidateCompletedEventHandler
        
        Public Event MNbadbwebstp004Completed As MNbadbwebstp004CompletedEventHandler
        
        ''' <summary>
        ''' The SOAP action and the literal, wrapped style mean that the parameter names become the
        ''' child element names of the request, so renaming UID or PWD changes the message sent to
        ''' the server.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://entreservice.ixnevo.se/GetBawebRet", RequestNamespace:="http://entreservice.ixnevo.se", ResponseNamespace:="http://entreservice.ixnevo.se", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetBawebRet(ByVal UID As String, ByVal PWD As String) As String
            ' Invoke finds the attribute above by method name, serialises the arguments in array
            ' order and blocks until the reply arrives; a SOAP fault from the server surfaces here
            ' as a SoapException.
            Dim results() As Object = Me.Invoke("GetBawebRet", New Object() {UID, PWD})
            ' Element zero of the results holds the operation's return value; with Option Strict
            ' Off the CType conversion is done at run time, and a missing value becomes Nothing.
            Return CType(results(0),String)
        End Function
        
        ''' <summary>
        ''' Passing Nothing as userState means this call cannot later be singled out by CancelAsync
        ''' with its own token.
        ''' </summary>
        Public Overloads Sub GetBawebRetAsync(ByVal UID As String, ByVal PWD As String)
            Me.GetBawebRetAsync(UID, PWD, Nothing)
        End Sub
        
        Public Overloads Sub GetBawebRetAsync(ByVal UID As String, ByVal PWD As String, ByVal userState As Object)
            ' Creating the callback lazily keeps a single delegate instance per operation, no
            ' matter how many calls are made.
            If (Me.GetBawebRetOperationCompleted Is Nothing) Then
                Me.GetBawebRetOperationCompleted = AddressOf Me.OnGetBawebRetOperationCompleted
            End If
            ' The userState given here comes back unchanged in the completed event args and is
            ' also the key that CancelAsync matches against.
            Me.InvokeAsync("GetBawebRet", New Object() {UID, PWD}, Me.GetBawebRetOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetBawebRetOperationCompleted(ByVal arg As Object)
            ' GetBawebRetCompletedEvent is the hidden backing field Visual Basic makes for the
            ' event; when no handler is attached, the finished result is simply discarded.
            If (Not (Me.GetBawebRetCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Errors and cancellation are passed along in the event args rather than thrown
                ' here; they surface only when a handler reads Result.
                RaiseEvent GetBawebRetCompleted(Me, New GetBawebRetCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://entreservice.ixnevo.se/GetBawebErr", RequestNamespace:="http://entreservice.ixnevo.se", ResponseNamespace:="http://entreservice.ixnevo.se", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetBawebErr(ByVal UID As String, ByVal PWD As String) As String
            Dim results() As Object = Me.Invoke("GetBawebErr", New Object() {UID, PWD})
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub GetBawebErrAsync(ByVal UID As String, ByVal PWD As String)
            Me.GetBawebErrAsync(UID, PWD, Nothing)
        End Sub
        
        ''' <summary>
        ''' Follows the same lazy-callback pattern as GetBawebRetAsync, using its own callback field
        ''' so that completions of the two operations never mix.
        ''' </summary>
        Public Overloads Sub GetBawebErrAsync(ByVal UID As String, ByVal PWD As String, ByVal userState As Object)
            If (Me.GetBawebErrOperationCompleted Is Nothing) Then
                Me.GetBawebErrOperationCompleted = AddressOf Me.OnGetBawebErrOperationCompleted
            End If
            Me.InvokeAsync("GetBawebErr", New Object() {UID, PWD}, Me.GetBawebErrOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetBawebErrOperationCompleted(ByVal arg As Object)
            ' The result is dropped when no GetBawebErrCompleted handler is attached.
            If (Not (Me.GetBawebErrCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetBawebErrCompleted(Me, New GetBawebErrCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://entreservice.ixnevo.se/badbwebstp004", RequestNamespace:="http://entreservice.ixnevo.se", ResponseNamespace:="http://entreservice.ixnevo.se", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function badbwebstp004(ByVal UID As String, ByVal PWD As String, ByVal strInFileName As String, ByVal strOutFileName As String, ByVal strData As String, ByVal SCRNR As Integer) As String
            Dim results() As Object = Me.Invoke("badbwebstp004", New Object() {UID, PWD, strInFileName, strOutFileName, strData, SCRNR})
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub badbwebstp004Async(ByVal UID As String, ByVal PWD As String, ByVal strInFileName As String, ByVal strOutFileName As String, ByVal strData As String, ByVal SCRNR As Integer)
            Me.badbwebstp004Async(UID, PWD, strInFileName, strOutFileName, strData, SCRNR, Nothing)
        End Sub
        
        ''' <summary>
        ''' The argument array here has to match the one in badbwebstp004 element for element,
        ''' because both feed the same server operation.
        ''' </summary>
        Public Overloads Sub badbwebstp004Async(ByVal UID As String, ByVal PWD As String, ByVal strInFileName As String, ByVal strOutFileName As String, ByVal strData As String, ByVal SCRNR As Integer, ByVal userState As Object)
            If (Me.badbwebstp004OperationCompleted Is Nothing) Then
                Me.badbwebstp004OperationCompleted = AddressOf Me.Onbadbwebstp004OperationCompleted
            End If
            Me.InvokeAsync("badbwebstp004", New Object() {UID, PWD, strInFileName, strOutFileName, strData, SCRNR}, Me.badbwebstp004OperationCompleted, userState)
        End Sub
        
        Private Sub Onbadbwebstp004OperationCompleted(ByVal arg As Object)
            ' The completion is raised only when a badbwebstp004Completed handler is attached.
            If (Not (Me.badbwebstp004CompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent badbwebstp004Completed(Me, New badbwebstp004CompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://entreservice.ixnevo.se/Validate", RequestNamespace:="http://entreservice.ixnevo.se", ResponseNamespace:="http://entreservice.ixnevo.se", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function Validate(ByVal UID As String, ByVal PWD As String) As String
            Dim results() As Object = Me.Invoke("Validate", New Object() {UID, PWD})
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub ValidateAsync(ByVal UID As String, ByVal PWD As String)
            Me.ValidateAsync(UID, PWD, Nothing)
        End Sub
        
        ''' <summary>
        ''' Completions arrive through ValidateCompleted and carry back the userState given here.
        ''' </summary>
        Public Overloads Sub ValidateAsync(ByVal UID As String, ByVal PWD As String, ByVal userState As Object)
            If (Me.ValidateOperationCompleted Is Nothing) Then
                Me.ValidateOperationCompleted = AddressOf Me.OnValidateOperationCompleted
            End If
            Me.InvokeAsync("Validate", New Object() {UID, PWD}, Me.ValidateOperationCompleted, userState)
        End Sub
        
        Private Sub OnValidateOperationCompleted(ByVal arg As Object)
            If (Not (Me.ValidateCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent ValidateCompleted(Me, New ValidateCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://entreservice.ixnevo.se/Tokenbadbwebstp004", RequestNamespace:="http://entreservice.ixnevo.se", ResponseNamespace:="http://entreservice.ixnevo.se", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function Tokenbadbwebstp004(ByVal Token As String, ByVal strInFileName As String, ByVal strOutFileName As String, ByVal strData As String, ByVal SCRNR As Integer) As String
            Dim results() As Object = Me.Invoke("Tokenbadbwebstp004", New Object() {Token, strInFileName, strOutFileName, strData, SCRNR})
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub Tokenbadbwebstp004Async(ByVal Token As String, ByVal strInFileName As String, ByVal strOutFileName As String, ByVal strData As String, ByVal SCRNR As Integer)
            Me.Tokenbadbwebstp004Async(Token, strInFileName, strOutFileName, strData, SCRNR, Nothing)
        End Sub
        
        ''' <summary>
        ''' Completion for this call is reported through Tokenbadbwebstp004Completed.
        ''' </summary>
        Public Overloads Sub Tokenbadbwebstp004Async(ByVal Token As String, ByVal strInFileName As String, ByVal strOutFileName As String, ByVal strData As String, ByVal SCRNR As Integer, ByVal userState As Object)
            If (Me.Tokenbadbwebstp004OperationCompleted Is Nothing) Then
                Me.Tokenbadbwebstp004OperationCompleted = AddressOf Me.OnTokenbadbwebstp004OperationCompleted
            End If
            Me.InvokeAsync("Tokenbadbwebstp004", New Object() {Token, strInFileName, strOutFileName, strData, SCRNR}, Me.Tokenbadbwebstp004OperationCompleted, userState)
        End Sub
        
        Private Sub OnTokenbadbwebstp004OperationCompleted(ByVal arg As Object)
            If (Not (Me.Tokenbadbwebstp004CompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent Tokenbadbwebstp004Completed(Me, New Tokenbadbwebstp004CompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://entreservice.ixnevo.se/TokenValidate", RequestNamespace:="http://entreservice.ixnevo.se", ResponseNamespace:="http://entreservice.ixnevo.se", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function TokenValidate(ByVal Token As String) As String
            Dim results() As Object = Me.Invoke("TokenValidate", New Object() {Token})
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub TokenValidateAsync(ByVal Token As String)
            Me.TokenValidateAsync(Token, Nothing)
        End Sub
        
        ''' <summary>
        ''' Completions are delivered through TokenValidateCompleted, together with the userState
        ''' passed here.
        ''' </summary>
        Public Overloads Sub TokenValidateAsync(ByVal Token As String, ByVal userState As Object)
            If (Me.TokenValidateOperationCompleted Is Nothing) Then
                Me.TokenValidateOperationCompleted = AddressOf Me.OnTokenValidateOperationCompleted
            End If
            Me.InvokeAsync("TokenValidate", New Object() {Token}, Me.TokenValidateOperationCompleted, userState)
        End Sub
        
        Private Sub OnTokenValidateOperationCompleted(ByVal arg As Object)
            If (Not (Me.TokenValidateCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent TokenValidateCompleted(Me, New TokenValidateCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://entreservice.ixnevo.se/MNbadbwebstp004", RequestNamespace:="http://entreservice.ixnevo.se", ResponseNamespace:="http://entreservice.ixnevo.se", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function MNbadbwebstp004(ByVal UID As String, ByVal PWD As String, ByVal strInFileName As String, ByVal strOutFileName As String, ByVal strData As String, ByVal SCRNR As Integer) As String
            Dim results() As Object = Me.Invoke("MNbadbwebstp004", New Object() {UID, PWD, strInFileName, strOutFileName, strData, SCRNR})
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub MNbadbwebstp004Async(ByVal UID As String, ByVal PWD As String, ByVal strInFileName As String, ByVal strOutFileName As String, ByVal strData As String, ByVal SCRNR As Integer)
            Me.MNbadbwebstp004Async(UID, PWD, strInFileName, strOutFileName, strData, SCRNR, Nothing)
        End Sub
        
        ''' <summary>
        ''' This call uses its own callback field, separate from badbwebstp004Async, even though the
        ''' arguments are identical.
        ''' </summary>
        Public Overloads Sub MNbadbwebstp004Async(ByVal UID As String, ByVal PWD As String, ByVal strInFileName As String, ByVal strOutFileName As String, ByVal strData As String, ByVal SCRNR As Integer, ByVal userState As Object)
            If (Me.MNbadbwebstp004OperationCompleted Is Nothing) Then
                Me.MNbadbwebstp004OperationCompleted = AddressOf Me.OnMNbadbwebstp004OperationCompleted
            End If
            Me.InvokeAsync("MNbadbwebstp004", New Object() {UID, PWD, strInFileName, strOutFileName, strData, SCRNR}, Me.MNbadbwebstp004OperationCompleted, userState)
        End Sub
        
        Private Sub OnMNbadbwebstp004OperationCompleted(ByVal arg As Object)
            ' The result is dropped when no MNbadbwebstp004Completed handler is attached.
            If (Not (Me.MNbadbwebstp004CompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent MNbadbwebstp004Completed(Me, New MNbadbwebstp004CompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Cancels the pending call that was started with this userState; its Completed event is
        ''' still raised, with Cancelled set to True, so reading Result there throws.
        ''' </summary>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            MyBase.CancelAsync(userState)
        End Sub
        
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            ' A string that is not an absolute URI makes the Uri constructor throw a
            ' UriFormatException, which then escapes from the Url setter or the constructor.
            Dim wsUri As System.Uri = New System.Uri(url)
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            Return false
        End Function
    End Class
    
    ''' <summary>
    ''' Each delegate type has the signature that its matching Completed event uses, giving handlers
    ''' a typed event args object instead of the general InvokeCompletedEventArgs.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1099.0")>  _
    Public Delegate Sub badbwebstp004CompletedEventHandler(ByVal sender As Object, ByVal e As badbwebstp004CompletedEventArgs)

    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1099.0")>  _
    Public Delegate Sub MNbadbwebstp004CompletedEventHandler(ByVal sender As Object, ByVal e As MNbadbwebstp004CompletedEventArgs)

    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1099.0")>  _
    Public Delegate Sub TokenValidateCompletedEventHandler(ByVal sender As Object, ByVal e As TokenValidateCompletedEventArgs)

    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1099.0")>  _
    Public Delegate Sub Tokenbadbwebstp004CompletedEventHandler(ByVal sender As Object, ByVal e As Tokenbadbwebstp004CompletedEventArgs)

    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1099.0")>  _
    Public Delegate Sub ValidateCompletedEventHandler(ByVal sender As Object, ByVal e As ValidateCompletedEventArgs)

    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1099.0")>  _
    Public Delegate Sub GetBawebRetCompletedEventHandler(ByVal sender As Object, ByVal e As GetBawebRetCompletedEventArgs)

    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1099.0")>  _
    Public Delegate Sub GetBawebErrCompletedEventHandler(ByVal sender As Object, ByVal e As GetBawebErrCompletedEventArgs)
    
    ''' <summary>
    ''' Carries the outcome of one GetBawebRetAsync call: the base class keeps the error,
    ''' cancellation flag and userState, and this class adds the raw results.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1099.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class GetBawebRetCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' The raw results array exactly as the base protocol returned it; it is not copied, and
        ''' element zero is the return value.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' Declared Friend so that only the proxy in this assembly can build it, from the parts of
        ''' an InvokeCompletedEventArgs.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As String
            Get
                ' Throws an InvalidOperationException if the call was cancelled, or a
                ' TargetInvocationException wrapping Error if it failed, so the cast below runs
                ' only after success.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1099.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class GetBawebErrCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Holds the reply to GetBawebErrAsync; element zero is the return value.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As String
            Get
                ' Reading Result after a failed or cancelled call throws instead of returning a
                ' value.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1099.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class badbwebstp004CompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Holds the reply to badbwebstp004Async, with the return string at index zero.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As String
            Get
                ' Any error from the call is rethrown here when the handler reads Result.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1099.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class ValidateCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Holds the reply to ValidateAsync, with the return string at index zero.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As String
            Get
                ' A cancelled or failed Validate call makes this getter throw.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1099.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class Tokenbadbwebstp004CompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Holds the reply to Tokenbadbwebstp004Async; element zero is the returned string.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As String
            Get
                ' Failures are surfaced here, at the point where the handler reads Result.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1099.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class TokenValidateCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Holds the reply to TokenValidateAsync; element zero is the returned string.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As String
            Get
                ' Throws if the TokenValidate call failed or was cancelled.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1099.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class MNbadbwebstp004CompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Holds the reply to MNbadbwebstp004Async, with the return string at index zero.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As String
            Get
                ' As with the other event args classes, an error or cancellation is rethrown here
                ' rather than when the event is raised.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
End Namespace
