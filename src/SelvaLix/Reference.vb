' Calls a SOAP web service with three verification operations, Verify, Verify2 and Verify3, on top
' of SoapHttpClientProtocol. Each operation can be called in two ways. A synchronous call hands
' its arguments, in order, to Invoke and casts the first returned part to String. An asynchronous
' call goes through InvokeAsync with a cached callback, which raises a matching event whose args
' class defers any error until Result is read. The endpoint comes from application settings at
' construction, and a flag records whether the credentials choice came from the caller, so a later
' Url change can undo only the constructor's own default.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace SelvaLix
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="SelvaLixSoap", [Namespace]:="http://webservices.example/SelvaLix/")>  _
    Public Class SelvaLix
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Completion callback for asynchronous Verify calls; it stays Nothing until the first
        ''' VerifyAsync call creates it, and later calls reuse it.
        ''' </summary>
        Private VerifyOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Same cached-callback role for Verify2Async.
        ''' </summary>
        Private Verify2OperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Same cached-callback role for Verify3Async.
        ''' </summary>
        Private Verify3OperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' False only while UseDefaultCredentials holds the constructor's own local-endpoint
        ''' default; any caller assignment, or a non-local endpoint at construction, sets it True,
        ''' after which the Url setter leaves credentials alone.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        '''<remarks/>
        Public Sub New()
            MyBase.New
            ' The address is read from the application's settings, so moving the service needs no
            ' code change.
            Me.Url = Global.OrphanedAttachmentDeleter.My.MySettings.Default.OrphanedAttachmentDeleter_SelvaLix_SelvaLix
            ' A localhost endpoint on port 1024 or above gets default credentials automatically,
            ' and the flag is left False to mark that the caller did not choose this.
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                Me.UseDefaultCredentials = true
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                ' For any other endpoint the flag is set True, so no later Url change will switch
                ' credentials off.
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                ' Default credentials are cleared only when all three hold: the current address is
                ' local, the caller never set credentials, and the new address is not local.
                ' Example: built with localhost:8080, then pointed at a remote host, credentials
                ' go off. If the caller had set UseDefaultCredentials first, the caller's value is
                ' kept.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    ' Writes MyBase directly so the explicit flag stays False; going through
                    ' Me.UseDefaultCredentials would set it True.
                    MyBase.UseDefaultCredentials = false
                End If
                MyBase.Url = value
            End Set
        End Property
        
        ''' <summary>
        ''' Any assignment, even of the current value, counts as the caller's choice and stops the
        ''' Url setter from changing credentials afterwards.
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
        Public Event VerifyCompleted As VerifyCompletedEventHandler
        
        '''<remarks/>
        Public Event Verify2Completed As Verify2CompletedEventHandler
        
        '''<remarks/>
        Public Event Verify3Completed As Verify3CompletedEventHandler
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://webservices.example/SelvaLix/Verify", RequestNamespace:="http://webservices.example/SelvaLix/", ResponseNamespace:="http://webservices.example/SelvaLix/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function Verify(ByVal Username As String, ByVal Password As String, ByVal Version As String) As String
            ' The array order must match this method's parameter list. Invoke returns the response
            ' parts, where element 0 is the string result, and a SOAP fault surfaces here as an
            ' exception.
            Dim results() As Object = Me.Invoke("Verify", New Object() {Username, Password, Version})
            Return CType(results(0),String)
        End Function
        
        '''<remarks/>
        Public Overloads Sub VerifyAsync(ByVal Username As String, ByVal Password As String, ByVal Version As String)
            ' Uses Nothing as user state, so handlers see Nothing in UserState and cannot tell
            ' such calls apart.
            Me.VerifyAsync(Username, Password, Version, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub VerifyAsync(ByVal Username As String, ByVal Password As String, ByVal Version As String, ByVal userState As Object)
            If (Me.VerifyOperationCompleted Is Nothing) Then
                Me.VerifyOperationCompleted = AddressOf Me.OnVerifyOperationCompleted
            End If
            ' Returns at once; the outcome arrives only through the VerifyCompleted event when the
            ' callback runs.
            Me.InvokeAsync("Verify", New Object() {Username, Password, Version}, Me.VerifyOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Receives an InvokeCompletedEventArgs. When no handler is attached, the outcome,
        ''' including any error, goes nowhere.
        ''' </summary>
        Private Sub OnVerifyOperationCompleted(ByVal arg As Object)
            ' VerifyCompletedEvent is the backing field Visual Basic creates for the
            ' VerifyCompleted event; testing it skips building args that no one would receive.
            If (Not (Me.VerifyCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Results is passed on unread, so conversion and error checks wait until a handler
                ' reads Result.
                RaiseEvent VerifyCompleted(Me, New VerifyCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://webservices.example/SelvaLix/Verify2", RequestNamespace:="http://webservices.example/SelvaLix/", ResponseNamespace:="http://webservices.example/SelvaLix/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function Verify2(ByVal Username As String, ByVal Password As String, ByVal Version As String, ByVal LongVersion As String, ByVal Program As String, ByVal Hostname As String, ByVal WinVer As String, ByVal PID As String, ByVal CurrentWindowsUser As String, ByVal CurrentDomain As String) As String
            ' Sends ten strings, adding build, program, host, OS, process and user details to
            ' Verify's three; the order must line up with this method's parameters.
            Dim results() As Object = Me.Invoke("Verify2", New Object() {Username, Password, Version, LongVersion, Program, Hostname, WinVer, PID, CurrentWindowsUser, CurrentDomain})
            Return CType(results(0),String)
        End Function
        
        '''<remarks/>
        Public Overloads Sub Verify2Async(ByVal Username As String, ByVal Password As String, ByVal Version As String, ByVal LongVersion As String, ByVal Program As String, ByVal Hostname As String, ByVal WinVer As String, ByVal PID As String, ByVal CurrentWindowsUser As String, ByVal CurrentDomain As String)
            ' Uses Nothing as user state, as in the shorter VerifyAsync overload.
            Me.Verify2Async(Username, Password, Version, LongVersion, Program, Hostname, WinVer, PID, CurrentWindowsUser, CurrentDomain, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub Verify2Async(ByVal Username As String, ByVal Password As String, ByVal Version As String, ByVal LongVersion As String, ByVal Program As String, ByVal Hostname As String, ByVal WinVer As String, ByVal PID As String, ByVal CurrentWindowsUser As String, ByVal CurrentDomain As String, ByVal userState As Object)
            If (Me.Verify2OperationCompleted Is Nothing) Then
                Me.Verify2OperationCompleted = AddressOf Me.OnVerify2OperationCompleted
            End If
            ' The result arrives only through Verify2Completed.
            Me.InvokeAsync("Verify2", New Object() {Username, Password, Version, LongVersion, Program, Hostname, WinVer, PID, CurrentWindowsUser, CurrentDomain}, Me.Verify2OperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Same dispatch as OnVerifyOperationCompleted, but for Verify2 results.
        ''' </summary>
        Private Sub OnVerify2OperationCompleted(ByVal arg As Object)
            If (Not (Me.Verify2CompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent Verify2Completed(Me, New Verify2CompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://webservices.example/SelvaLix/Verify3", RequestNamespace:="http://webservices.example/SelvaLix/", ResponseNamespace:="http://webservices.example/SelvaLix/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function Verify3(ByVal Username As String, ByVal Password As String, ByVal Version As String, ByVal LongVersion As String, ByVal Program As String, ByVal Hostname As String, ByVal WinVer As String, ByVal PID As String, ByVal CurrentWindowsUser As String, ByVal CurrentDomain As String, ByVal Comments As String) As String
            ' Same as Verify2 with Comments appended as the eleventh value.
            Dim results() As Object = Me.Invoke("Verify3", New Object() {Username, Password, Version, LongVersion, Program, Hostname, WinVer, PID, CurrentWindowsUser, CurrentDomain, Comments})
            Return CType(results(0),String)
        End Function
        
        '''<remarks/>
        Public Overloads Sub Verify3Async(ByVal Username As String, ByVal Password As String, ByVal Version As String, ByVal LongVersion As String, ByVal Program As String, ByVal Hostname As String, ByVal WinVer As String, ByVal PID As String, ByVal CurrentWindowsUser As String, ByVal CurrentDomain As String, ByVal Comments As String)
            Me.Verify3Async(Username, Password, Version, LongVersion, Program, Hostname, WinVer, PID, CurrentWindowsUser, CurrentDomain, Comments, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub Verify3Async(ByVal Username As String, ByVal Password As String, ByVal Version As String, ByVal LongVersion As String, ByVal Program As String, ByVal Hostname As String, ByVal WinVer As String, ByVal PID As String, ByVal CurrentWindowsUser As String, ByVal CurrentDomain As String, ByVal Comments As String, ByVal userState As Object)
            If (Me.Verify3OperationCompleted Is Nothing) Then
                Me.Verify3OperationCompleted = AddressOf Me.OnVerify3OperationCompleted
            End If
            ' The result arrives only through Verify3Completed.
            Me.InvokeAsync("Verify3", New Object() {Username, Password, Version, LongVersion, Program, Hostname, WinVer, PID, CurrentWindowsUser, CurrentDomain, Comments}, Me.Verify3OperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Same dispatch as OnVerifyOperationCompleted, but for Verify3 results.
        ''' </summary>
        Private Sub OnVerify3OperationCompleted(ByVal arg As Object)
            If (Not (Me.Verify3CompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent Verify3Completed(Me, New Verify3CompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            ' The base class matches pending calls by the userState object passed to the
            ' asynchronous method, so only a call started with that same object is cancelled.
            MyBase.CancelAsync(userState)
        End Sub
        
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            ' A string that is not an absolute URI makes the Uri constructor throw, which
            ' propagates out of the constructor or the Url setter.
            Dim wsUri As System.Uri = New System.Uri(url)
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            Return false
        End Function
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0")>  _
    Public Delegate Sub VerifyCompletedEventHandler(ByVal sender As Object, ByVal e As VerifyCompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class VerifyCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Raw response parts; element 0 holds the string result.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' Friend so that only code in this assembly creates these args; the error, cancellation
        ''' flag and user state go to AsyncCompletedEventArgs.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As String
            Get
                ' Throws a TargetInvocationException wrapping Error if the call failed, or
                ' InvalidOperationException if it was cancelled, so handlers should check Error
                ' and Cancelled before reading Result.
                Me.RaiseExceptionIfNecessary
                ' On success, element 0 is cast to String, and a Nothing part stays Nothing.
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0")>  _
    Public Delegate Sub Verify2CompletedEventHandler(ByVal sender As Object, ByVal e As Verify2CompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class Verify2CompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Raw response parts for Verify2; element 0 is the result.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As String
            Get
                ' Throws on failure or cancellation exactly as VerifyCompletedEventArgs.Result
                ' does.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0")>  _
    Public Delegate Sub Verify3CompletedEventHandler(ByVal sender As Object, ByVal e As Verify3CompletedEventArgs)
    
    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1055.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class Verify3CompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Raw response parts for Verify3; element 0 is the result.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        '''<remarks/>
        Public ReadOnly Property Result() As String
            Get
                ' Throws on failure or cancellation before the cast, as in the other args classes.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
End Namespace
