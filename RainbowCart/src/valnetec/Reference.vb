' Calls two SOAP operations of a remote web service, GetUrlHashCode and FastRegister. Each can run
' blocking through Invoke, or asynchronously through InvokeAsync, whose completion is raised as a
' typed event carrying a completed-event-args object. The endpoint address is read from
' application settings when the client is constructed. The Url and UseDefaultCredentials
' properties share a flag: default credentials are switched on automatically for a localhost
' endpoint on port 1024 or higher, and switched off again when the address moves to a non-local
' host, unless the caller set them explicitly. An async result is read through the args' Result
' property, which first rethrows any failure or cancellation.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace valnetec
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.42"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="RainbowShoppingcartSoap", [Namespace]:="http://tempuri.org/Pos.ec/RainbowShoppingcart")>  _
    Partial Public Class RainbowShoppingcart
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Callback delegate for async GetUrlHashCode calls, created lazily on first use and then
        ''' reused.
        ''' </summary>
        Private GetUrlHashCodeOperationCompleted As System.Threading.SendOrPostCallback
        
        Private FastRegisterOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' True once the caller has chosen the credentials, or when the initial endpoint is remote;
        ''' while it is true, the Url setter never changes UseDefaultCredentials.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        '''<remarks/>
        Public Sub New()
            MyBase.New
            ' Assigning through the shadowed Url setter rather than MyBase.Url runs its credential
            ' check as part of construction.
            Me.Url = My.MySettings.Default.RainbowCart_valnetec_RainbowShoppingcart
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                Me.UseDefaultCredentials = true
                ' Must come after the line above, whose property setter marks the flag true;
                ' leaving it true would stop a later move to a remote Url from turning the
                ' automatic credentials back off.
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                ' A remote starting endpoint counts as an explicit choice, so later Url changes
                ' leave the credentials untouched.
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                ' Only a move from a local endpoint to a non-local one, with credentials not
                ' chosen by the caller, clears them; for example, going from localhost on port
                ' 8080 to a remote host clears them, while going from localhost on port 8080 to
                ' localhost on port 9090 keeps them.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    ' Writes the base property directly, bypassing the shadowed setter, so the
                    ' explicit flag stays false.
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
                MyBase.UseDefaultCredentials = value
                ' Any assignment by the caller, even of the current value, marks the credentials
                ' as chosen.
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        '''<remarks/>
        Public Event GetUrlHashCodeCompleted As GetUrlHashCodeCompletedEventHandler
        
        '''<remarks/>
        Public Event FastRegisterCompleted As FastRegisterCompletedEventHandler
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/Pos.ec/RainbowShoppingcart/GetUrlHashCode", RequestNamespace:="http://tempuri.org/Pos.ec/RainbowShoppingcart", ResponseNamespace:="http://tempuri.org/Pos.ec/RainbowShoppingcart", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetUrlHashCode(ByVal sn As String) As String
            ' Sends sn as the single parameter and blocks until the reply arrives; element 0 of
            ' the returned array is the string result.
            Dim results() As Object = Me.Invoke("GetUrlHashCode", New Object() {sn})
            Return CType(results(0),String)
        End Function
        
        '''<remarks/>
        Public Overloads Sub GetUrlHashCodeAsync(ByVal sn As String)
            Me.GetUrlHashCodeAsync(sn, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub GetUrlHashCodeAsync(ByVal sn As String, ByVal userState As Object)
            If (Me.GetUrlHashCodeOperationCompleted Is Nothing) Then
                Me.GetUrlHashCodeOperationCompleted = AddressOf Me.OnGetUrlHashCodeOperationCompleted
            End If
            ' Returns at once; the result arrives later through
            ' OnGetUrlHashCodeOperationCompleted.
            Me.InvokeAsync("GetUrlHashCode", New Object() {sn}, Me.GetUrlHashCodeOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetUrlHashCodeOperationCompleted(ByVal arg As Object)
            ' Checks the event's backing field so that no args object is built when nobody has
            ' subscribed; in that case the completed result is discarded.
            If (Not (Me.GetUrlHashCodeCompletedEvent) Is Nothing) Then
                ' InvokeAsync supplies an InvokeCompletedEventArgs that holds the results array,
                ' any error, the cancel flag and the caller's userState, all of which are copied
                ' into the typed args.
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetUrlHashCodeCompleted(Me, New GetUrlHashCodeCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/Pos.ec/RainbowShoppingcart/FastRegister", RequestNamespace:="http://tempuri.org/Pos.ec/RainbowShoppingcart", ResponseNamespace:="http://tempuri.org/Pos.ec/RainbowShoppingcart", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function FastRegister(ByVal sn As String, ByVal email As String, ByVal url As String) As String()
            Dim results() As Object = Me.Invoke("FastRegister", New Object() {sn, email, url})
            ' Element 0 holds the entire string array returned by the service, not a single
            ' string.
            Return CType(results(0),String())
        End Function
        
        '''<remarks/>
        Public Overloads Sub FastRegisterAsync(ByVal sn As String, ByVal email As String, ByVal url As String)
            Me.FastRegisterAsync(sn, email, url, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub FastRegisterAsync(ByVal sn As String, ByVal email As String, ByVal url As String, ByVal userState As Object)
            ' Same lazy creation as the GetUrlHashCode callback: one delegate, created once and
            ' shared by every FastRegister call.
            If (Me.FastRegisterOperationCompleted Is Nothing) Then
                Me.FastRegisterOperationCompleted = AddressOf Me.OnFastRegisterOperationCompleted
            End If
            Me.InvokeAsync("FastRegister", New Object() {sn, email, url}, Me.FastRegisterOperationCompleted, userState)
        End Sub
        
        Private Sub OnFastRegisterOperationCompleted(ByVal arg As Object)
            If (Not (Me.FastRegisterCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Handlers receive the args and must read Result only after checking Error and
                ' Cancelled.
                RaiseEvent FastRegisterCompleted(Me, New FastRegisterCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            ' Cancels the pending async call that was started with the same userState object.
            MyBase.CancelAsync(userState)
        End Sub
        
        ''' <summary>
        ''' Returns true only when the host is localhost (compared case-insensitively) and the port
        ''' is at least 1024. For example, localhost on port 8080 gives true, localhost on the
        ''' default HTTP port 80 gives false, and any other host gives false. A null url gives
        ''' false; a string that is not an absolute URI makes the Uri constructor throw.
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
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.42"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class GetUrlHashCodeCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Raw results array from the completed call; only element 0 is ever read.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As String
            Get
                ' Throws instead of returning when the call failed or was cancelled, so Error and
                ' Cancelled should be checked first.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.42"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class FastRegisterCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            ' Keeps the array as passed in; it is cast only when Result is read.
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As String()
            Get
                Me.RaiseExceptionIfNecessary
                ' Follows the same order as GetUrlHashCodeCompletedEventArgs: the failure check
                ' first, then the string array from element 0.
                Return CType(Me.results(0),String())
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.42")>  _
    Public Delegate Sub GetUrlHashCodeCompletedEventHandler(ByVal sender As Object, ByVal e As GetUrlHashCodeCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.42")>  _
    Public Delegate Sub FastRegisterCompletedEventHandler(ByVal sender As Object, ByVal e As FastRegisterCompletedEventArgs)
    
End Namespace
