' Wraps three SOAP operations of one web service in a client class built on
' SoapHttpClientProtocol: one returns a string, and two send site data and return nothing. Each
' operation has a blocking form that calls Invoke, and an Async pair that calls InvokeAsync with a
' callback created on first use. That callback converts the framework's InvokeCompletedEventArgs
' into the operation's own Completed event. The Url and UseDefaultCredentials properties share a
' flag. Default credentials turned on automatically for a localhost endpoint are turned off again
' when the address moves elsewhere, unless the caller set them.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace FB_WS
    
    ''' <summary>
    ''' Every operation below is sent in document/literal wrapped style to whatever address Url
    ''' holds when the call is made.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.3053"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="ObreZoWSSoap", [Namespace]:="http://www.obrezo.example/")>  _
    Public Class ObreZoWS
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Each callback delegate is created on the first Async call of its operation and then
        ''' reused, so one delegate serves all later calls of that operation.
        ''' </summary>
        Private What_Is_My_IPOperationCompleted As System.Threading.SendOrPostCallback
        
        Private Report_on_Manager_StartOperationCompleted As System.Threading.SendOrPostCallback
        
        Private Report_on_Manager_ExitOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' True once a caller assigns UseDefaultCredentials, or when the starting Url is not local.
        ''' While it is false, moving Url off a local address turns default credentials off again.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        Public Sub New()
            MyBase.New
            ' The endpoint comes from application settings and passes through the shadowed Url
            ' setter. The local check then decides whether default credentials start on.
            Me.Url = My.MySettings.Default.FB_Feedback_Server_localhost_ObreZoWS
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                ' Assigning through the shadowed property sets the flag to true, so the next line
                ' resets it to mark the choice as automatic rather than explicit.
                Me.UseDefaultCredentials = true
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                ' Example: the old Url is localhost on port 8080, the flag is false, and the new
                ' Url names a remote host, so credentials are switched off before the address is
                ' stored. If the new Url is also local, or the caller set credentials, they are
                ' kept.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    MyBase.UseDefaultCredentials = false
                End If
                MyBase.Url = value
            End Set
        End Property
        
        Public Shadows Property UseDefaultCredentials() As Boolean
            Get
                Return MyBase.UseDefaultCredentials
            End Get
            Set
                ' Any assignment, even of the current value, marks the setting as explicit, so
                ' later Url changes leave it alone.
                MyBase.UseDefaultCredentials = value
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        Public Event What_Is_My_IPCompleted As What_Is_My_IPCompletedEventHandler
        
        Public Event Report_on_Manager_StartCompleted As Report_on_Manager_StartCompletedEventHandler
        
        Public Event Report_on_Manager_ExitCompleted As Report_on_Manager_ExitCompletedEventHandler
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.obrezo.example/What_Is_My_IP", RequestNamespace:="http://www.obrezo.example/", ResponseNamespace:="http://www.obrezo.example/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function What_Is_My_IP() As String
            ' An empty parameter array is sent. The first element of the returned array holds the
            ' operation's return value.
            Dim results() As Object = Me.Invoke("What_Is_My_IP", New Object(-1) {})
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub What_Is_My_IPAsync()
            ' Overload without a state token; it forwards Nothing as userState.
            Me.What_Is_My_IPAsync(Nothing)
        End Sub
        
        Public Overloads Sub What_Is_My_IPAsync(ByVal userState As Object)
            If (Me.What_Is_My_IPOperationCompleted Is Nothing) Then
                Me.What_Is_My_IPOperationCompleted = AddressOf Me.OnWhat_Is_My_IPOperationCompleted
            End If
            ' InvokeAsync returns at once, and the outcome arrives later through the callback.
            ' userState is carried into the event arguments so a handler can tell overlapping
            ' calls apart.
            Me.InvokeAsync("What_Is_My_IP", New Object(-1) {}, Me.What_Is_My_IPOperationCompleted, userState)
        End Sub
        
        Private Sub OnWhat_Is_My_IPOperationCompleted(ByVal arg As Object)
            ' The event is raised only when a handler is attached. With none, the outcome,
            ' including any error, is dropped.
            If (Not (Me.What_Is_My_IPCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Results is passed on so the Result property can return the string later. Error
                ' and cancellation go to the base event arguments.
                RaiseEvent What_Is_My_IPCompleted(Me, New What_Is_My_IPCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.obrezo.example/Report_on_Manager_Start", RequestNamespace:="http://www.obrezo.example/", ResponseNamespace:="http://www.obrezo.example/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Sub Report_on_Manager_Start(ByVal SubSite As String, ByVal conf_lines As String)
            ' The arguments are sent in the order the message expects, SubSite first. No response
            ' value is read.
            Me.Invoke("Report_on_Manager_Start", New Object() {SubSite, conf_lines})
        End Sub
        
        Public Overloads Sub Report_on_Manager_StartAsync(ByVal SubSite As String, ByVal conf_lines As String)
            Me.Report_on_Manager_StartAsync(SubSite, conf_lines, Nothing)
        End Sub
        
        Public Overloads Sub Report_on_Manager_StartAsync(ByVal SubSite As String, ByVal conf_lines As String, ByVal userState As Object)
            If (Me.Report_on_Manager_StartOperationCompleted Is Nothing) Then
                Me.Report_on_Manager_StartOperationCompleted = AddressOf Me.OnReport_on_Manager_StartOperationCompleted
            End If
            ' Uses the same callback and userState pattern as What_Is_My_IPAsync, with the two
            ' string arguments packed in the same order as the blocking call.
            Me.InvokeAsync("Report_on_Manager_Start", New Object() {SubSite, conf_lines}, Me.Report_on_Manager_StartOperationCompleted, userState)
        End Sub
        
        Private Sub OnReport_on_Manager_StartOperationCompleted(ByVal arg As Object)
            If (Not (Me.Report_on_Manager_StartCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Only error, cancellation and state are forwarded, because this operation returns
                ' no value.
                RaiseEvent Report_on_Manager_StartCompleted(Me, New System.ComponentModel.AsyncCompletedEventArgs(invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.obrezo.example/Report_on_Manager_Exit", RequestNamespace:="http://www.obrezo.example/", ResponseNamespace:="http://www.obrezo.example/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Sub Report_on_Manager_Exit(ByVal SubSite As String)
            ' SubSite is the only value sent, and nothing is read back.
            Me.Invoke("Report_on_Manager_Exit", New Object() {SubSite})
        End Sub
        
        Public Overloads Sub Report_on_Manager_ExitAsync(ByVal SubSite As String)
            Me.Report_on_Manager_ExitAsync(SubSite, Nothing)
        End Sub
        
        Public Overloads Sub Report_on_Manager_ExitAsync(ByVal SubSite As String, ByVal userState As Object)
            If (Me.Report_on_Manager_ExitOperationCompleted Is Nothing) Then
                Me.Report_on_Manager_ExitOperationCompleted = AddressOf Me.OnReport_on_Manager_ExitOperationCompleted
            End If
            Me.InvokeAsync("Report_on_Manager_Exit", New Object() {SubSite}, Me.Report_on_Manager_ExitOperationCompleted, userState)
        End Sub
        
        Private Sub OnReport_on_Manager_ExitOperationCompleted(ByVal arg As Object)
            If (Not (Me.Report_on_Manager_ExitCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' As with the start report, the event carries only error, cancellation and state.
                RaiseEvent Report_on_Manager_ExitCompleted(Me, New System.ComponentModel.AsyncCompletedEventArgs(invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            ' Forwards to the base class, which cancels the pending call started with this same
            ' userState.
            MyBase.CancelAsync(userState)
        End Sub
        
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            ' Returns true only for a non-empty URL whose host is localhost, in any letter case,
            ' and whose port is 1024 or higher. Example: localhost on port 8080 gives true, while
            ' port 80 or any other host gives false.
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            ' A malformed non-empty URL makes the Uri constructor throw UriFormatException instead
            ' of returning false.
            Dim wsUri As System.Uri = New System.Uri(url)
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            Return false
        End Function
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.3053"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class What_Is_My_IPCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Raw response array kept from the call; element 0 is the returned string.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As String
            Get
                ' Rethrows a stored error, or reports cancellation, before any result is read, so
                ' a failed call never yields a value here.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Handler signature for What_Is_My_IPCompleted; the string is read from the argument's Result
    ''' property.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.3053")>  _
    Public Delegate Sub What_Is_My_IPCompletedEventHandler(ByVal sender As Object, ByVal e As What_Is_My_IPCompletedEventArgs)
    
    ''' <summary>
    ''' Both report operations use plain AsyncCompletedEventArgs because they return no data.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.3053")>  _
    Public Delegate Sub Report_on_Manager_StartCompletedEventHandler(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.3053")>  _
    Public Delegate Sub Report_on_Manager_ExitCompletedEventHandler(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)
    
End Namespace
