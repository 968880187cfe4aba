' Client proxy for a SOAP web service that exchanges revision records and returns lists of
' connection and cache-statistics strings. Each remote operation has a blocking method that calls
' Invoke and casts the first element of the returned object array. Each also has Async overloads
' that call InvokeAsync with a completion callback created on first use and cached. When an async
' call ends, the matching private completion handler copies the InvokeCompletedEventArgs into a
' typed event-args object and raises the public event, but only if a handler is attached. The Url
' and UseDefaultCredentials shadows share the useDefaultCredentialsSetExplicitly flag, so default
' credentials turned on for a localhost address are turned off again when the URL moves elsewhere.
Imports System.Web.Services
Imports System.Xml.Serialization

Namespace CurriculumRevisionsWS

''' <summary>
''' Inheriting SoapHttpClientProtocol supplies Invoke, InvokeAsync, CancelAsync and the proxy and
''' timeout settings; the binding attribute names the SOAP binding and XML namespace that every
''' method attribute below repeats.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.1"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Web.Services.WebServiceBindingAttribute(Name:="CurriculumUpdateSoap", [Namespace]:="http://services.belvono.com/sos2/autoupdate/2005/CurriculumRevisions")>  _
Public Class CurriculumUpdate
    Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
    
    ''' <summary>
    ''' Completion callback for LoginAsync, created on the first async call and reused afterwards;
    ''' the other OperationCompleted fields follow the same pattern for their own operations.
    ''' </summary>
    Private LoginOperationCompleted As System.Threading.SendOrPostCallback
    
    Private GetRevisionsOperationCompleted As System.Threading.SendOrPostCallback
    
    Private GetMMRevisionsOperationCompleted As System.Threading.SendOrPostCallback
    
    Private SetRevisionsOperationCompleted As System.Threading.SendOrPostCallback
    
    Private GetConnectionsOperationCompleted As System.Threading.SendOrPostCallback
    
    Private GetCacheStatisticsOperationCompleted As System.Threading.SendOrPostCallback
    
    ''' <summary>
    ''' True once a caller assigns UseDefaultCredentials through the shadowing property, or when the
    ''' constructor finds a URL that is not local; while it is False, the Url setter may switch
    ''' default credentials off when leaving a localhost address.
    ''' </summary>
    Private useDefaultCredentialsSetExplicitly As Boolean
    
    Public Sub New()
        MyBase.New
        ' The assignment goes through the shadowing Url setter below, so its credential check also
        ' runs during construction.
        Me.Url = My.MySettings.Default.Core_CurriculumRevisionsWS_CurriculumUpdate
        ' Example: a configured URL whose host is localhost and whose port is 8080 enables default
        ' credentials but leaves them marked as not explicit; a URL on another host or on port 80
        ' takes the Else branch.
        If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
            Me.UseDefaultCredentials = true
            Me.useDefaultCredentialsSetExplicitly = false
        Else
            ' A URL that is not local marks the credential choice as explicit, which stops the Url
            ' setter from ever resetting it.
            Me.useDefaultCredentialsSetExplicitly = true
        End If
    End Sub
    
    ''' <summary>
    ''' Shadows rather than overrides, so the credential check runs only when the property is
    ''' reached through a CurriculumUpdate reference; a SoapHttpClientProtocol reference sets the
    ''' base Url directly.
    ''' </summary>
    Public Shadows Property Url() As String
        Get
            Return MyBase.Url
        End Get
        Set
            ' Default credentials are dropped only when all three hold: the current URL is local,
            ' nobody set UseDefaultCredentials explicitly, and the new URL is not local. Moving
            ' from localhost port 8080 to a remote host clears them; moving between two localhost
            ' ports keeps them. MyBase.Url must be read here, before the assignment below replaces
            ' it.
            If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                        AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                        AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                ' Writes the base property, not the shadow, so useDefaultCredentialsSetExplicitly
                ' stays False.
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
            ' Any assignment, even of the current value, marks the choice as explicit, after which
            ' Url changes never alter it.
            MyBase.UseDefaultCredentials = value
            Me.useDefaultCredentialsSetExplicitly = true
        End Set
    End Property
    
    ''' <summary>
    ''' Raised only for calls started with the matching Async method, from its private completion
    ''' handler; each carries the typed result or the error and cancellation state.
    ''' </summary>
    Public Event LoginCompleted As LoginCompletedEventHandler
    
    Public Event GetRevisionsCompleted As GetRevisionsCompletedEventHandler
    
    Public Event GetMMRevisionsCompleted As GetMMRevisionsCompletedEventHandler
    
    Public Event SetRevisionsCompleted As SetRevisionsCompletedEventHandler
    
    Public Event GetConnectionsCompleted As GetConnectionsCompletedEventHandler
    
    Public Event GetCacheStatisticsCompleted As GetCacheStatisticsCompletedEventHandler
    
    ''' <summary>
    ''' Blocking call that sends pwd as the single wrapped parameter and returns the Boolean the
    ''' service replies with; SOAP faults and transport errors propagate as exceptions from Invoke.
    ''' </summary>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://services.belvono.com/sos2/autoupdate/2005/CurriculumRevisions/Login", RequestNamespace:="http://services.belvono.com/sos2/autoupdate/2005/CurriculumRevisions", ResponseNamespace:="http://services.belvono.com/sos2/autoupdate/2005/CurriculumRevisions", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
    Public Function Login(ByVal pwd As String) As Boolean
        Dim results() As Object = Me.Invoke("Login", New Object() {pwd})
        Return CType(results(0),Boolean)
    End Function
    
    ''' <summary>
    ''' Passes Nothing as user state, so concurrent calls cannot be told apart in LoginCompleted or
    ''' cancelled one by one through CancelAsync.
    ''' </summary>
    Public Overloads Sub LoginAsync(ByVal pwd As String)
        Me.LoginAsync(pwd, Nothing)
    End Sub
    
    Public Overloads Sub LoginAsync(ByVal pwd As String, ByVal userState As Object)
        ' Creates and caches the callback lazily, so every later call reuses one delegate.
        If (Me.LoginOperationCompleted Is Nothing) Then
            Me.LoginOperationCompleted = AddressOf Me.OnLoginOperationCompleted
        End If
        Me.InvokeAsync("Login", New Object() {pwd}, Me.LoginOperationCompleted, userState)
    End Sub
    
    Private Sub OnLoginOperationCompleted(ByVal arg As Object)
        ' LoginCompletedEvent is the hidden backing delegate of LoginCompleted; when no handler is
        ' attached, the result is discarded without error.
        If (Not (Me.LoginCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            ' Results, Error, Cancelled and UserState are copied into typed args whose Result
            ' getter rethrows a failure instead of returning a value.
            RaiseEvent LoginCompleted(Me, New LoginCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    ''' <summary>
    ''' Blocking call: requestChunk and pwd are sent in that order as wrapped parameters, and the
    ''' array items in the reply are read as non-nillable elements.
    ''' </summary>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://services.belvono.com/sos2/autoupdate/2005/CurriculumRevisions/GetRevisions", RequestNamespace:="http://services.belvono.com/sos2/autoupdate/2005/CurriculumRevisions", ResponseNamespace:="http://services.belvono.com/sos2/autoupdate/2005/CurriculumRevisions", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
    Public Function GetRevisions(ByVal requestChunk As String, ByVal pwd As String) As <System.Xml.Serialization.XmlArrayItemAttribute(IsNullable:=false)> RevisionData()
        ' The cast targets the RevisionData class in this namespace, not the structure of the same
        ' name in BELVONO.Framework.Core. The two types cannot be swapped for each other.
        Dim results() As Object = Me.Invoke("GetRevisions", New Object() {requestChunk, pwd})
        Return CType(results(0),RevisionData())
    End Function
    
    Public Overloads Sub GetRevisionsAsync(ByVal requestChunk As String, ByVal pwd As String)
        Me.GetRevisionsAsync(requestChunk, pwd, Nothing)
    End Sub
    
    ''' <summary>
    ''' Same lazy-callback pattern as LoginAsync; the arguments go in the same order as in the
    ''' blocking call.
    ''' </summary>
    Public Overloads Sub GetRevisionsAsync(ByVal requestChunk As String, ByVal pwd As String, ByVal userState As Object)
        If (Me.GetRevisionsOperationCompleted Is Nothing) Then
            Me.GetRevisionsOperationCompleted = AddressOf Me.OnGetRevisionsOperationCompleted
        End If
        Me.InvokeAsync("GetRevisions", New Object() {requestChunk, pwd}, Me.GetRevisionsOperationCompleted, userState)
    End Sub
    
    Private Sub OnGetRevisionsOperationCompleted(ByVal arg As Object)
        ' Skips building the args when GetRevisionsCompleted has no subscriber.
        If (Not (Me.GetRevisionsCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent GetRevisionsCompleted(Me, New GetRevisionsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    ''' <summary>
    ''' Same request as GetRevisions, but each reply item is an MMRevisionData, which adds
    ''' Extension.
    ''' </summary>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://services.belvono.com/sos2/autoupdate/2005/CurriculumRevisions/GetMMRevisions", RequestNamespace:="http://services.belvono.com/sos2/autoupdate/2005/CurriculumRevisions", ResponseNamespace:="http://services.belvono.com/sos2/autoupdate/2005/CurriculumRevisions", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
    Public Function GetMMRevisions(ByVal requestChunk As String, ByVal pwd As String) As <System.Xml.Serialization.XmlArrayItemAttribute(IsNullable:=false)> MMRevisionData()
        ' The cast targets the MMRevisionData class in this namespace, not the structure of the
        ' same name in BELVONO.Framework.Core.
        Dim results() As Object = Me.Invoke("GetMMRevisions", New Object() {requestChunk, pwd})
        Return CType(results(0),MMRevisionData())
    End Function
    
    Public Overloads Sub GetMMRevisionsAsync(ByVal requestChunk As String, ByVal pwd As String)
        Me.GetMMRevisionsAsync(requestChunk, pwd, Nothing)
    End Sub
    
    Public Overloads Sub GetMMRevisionsAsync(ByVal requestChunk As String, ByVal pwd As String, ByVal userState As Object)
        If (Me.GetMMRevisionsOperationCompleted Is Nothing) Then
            Me.GetMMRevisionsOperationCompleted = AddressOf Me.OnGetMMRevisionsOperationCompleted
        End If
        Me.InvokeAsync("GetMMRevisions", New Object() {requestChunk, pwd}, Me.GetMMRevisionsOperationCompleted, userState)
    End Sub
    
    Private Sub OnGetMMRevisionsOperationCompleted(ByVal arg As Object)
        If (Not (Me.GetMMRevisionsCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent GetMMRevisionsCompleted(Me, New GetMMRevisionsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    ''' <summary>
    ''' Sends the array as the only parameter; the operation has no return value, so the result of
    ''' Invoke is ignored.
    ''' </summary>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://services.belvono.com/sos2/autoupdate/2005/CurriculumRevisions/SetRevisions", RequestNamespace:="http://services.belvono.com/sos2/autoupdate/2005/CurriculumRevisions", ResponseNamespace:="http://services.belvono.com/sos2/autoupdate/2005/CurriculumRevisions", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
    Public Sub SetRevisions(<System.Xml.Serialization.XmlArrayItemAttribute(IsNullable:=false)> ByVal revsData() As MMRevisionData)
        Me.Invoke("SetRevisions", New Object() {revsData})
    End Sub
    
    Public Overloads Sub SetRevisionsAsync(ByVal revsData() As MMRevisionData)
        Me.SetRevisionsAsync(revsData, Nothing)
    End Sub
    
    Public Overloads Sub SetRevisionsAsync(ByVal revsData() As MMRevisionData, ByVal userState As Object)
        If (Me.SetRevisionsOperationCompleted Is Nothing) Then
            Me.SetRevisionsOperationCompleted = AddressOf Me.OnSetRevisionsOperationCompleted
        End If
        Me.InvokeAsync("SetRevisions", New Object() {revsData}, Me.SetRevisionsOperationCompleted, userState)
    End Sub
    
    Private Sub OnSetRevisionsOperationCompleted(ByVal arg As Object)
        If (Not (Me.SetRevisionsCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            ' The reply carries no value, so plain AsyncCompletedEventArgs are raised, and
            ' subscribers can read only Error, Cancelled and UserState.
            RaiseEvent SetRevisionsCompleted(Me, New System.ComponentModel.AsyncCompletedEventArgs(invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://services.belvono.com/sos2/autoupdate/2005/CurriculumRevisions/GetConnections", RequestNamespace:="http://services.belvono.com/sos2/autoupdate/2005/CurriculumRevisions", ResponseNamespace:="http://services.belvono.com/sos2/autoupdate/2005/CurriculumRevisions", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
    Public Function GetConnections() As String()
        ' New Object(-1) {} is a zero-length array, because -1 is the upper bound, so the request
        ' carries no parameters.
        Dim results() As Object = Me.Invoke("GetConnections", New Object(-1) {})
        Return CType(results(0),String())
    End Function
    
    Public Overloads Sub GetConnectionsAsync()
        Me.GetConnectionsAsync(Nothing)
    End Sub
    
    Public Overloads Sub GetConnectionsAsync(ByVal userState As Object)
        If (Me.GetConnectionsOperationCompleted Is Nothing) Then
            Me.GetConnectionsOperationCompleted = AddressOf Me.OnGetConnectionsOperationCompleted
        End If
        Me.InvokeAsync("GetConnections", New Object(-1) {}, Me.GetConnectionsOperationCompleted, userState)
    End Sub
    
    Private Sub OnGetConnectionsOperationCompleted(ByVal arg As Object)
        If (Not (Me.GetConnectionsCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent GetConnectionsCompleted(Me, New GetConnectionsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    ''' <summary>
    ''' Takes no parameters, like GetConnections; the reply is returned as a string array.
    ''' </summary>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://services.belvono.com/sos2/autoupdate/2005/CurriculumRevisions/GetCacheStatistics", RequestNamespace:="http://services.belvono.com/sos2/autoupdate/2005/CurriculumRevisions", ResponseNamespace:="http://services.belvono.com/sos2/autoupdate/2005/CurriculumRevisions", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
    Public Function GetCacheStatistics() As String()
        Dim results() As Object = Me.Invoke("GetCacheStatistics", New Object(-1) {})
        Return CType(results(0),String())
    End Function
    
    Public Overloads Sub GetCacheStatisticsAsync()
        Me.GetCacheStatisticsAsync(Nothing)
    End Sub
    
    Public Overloads Sub GetCacheStatisticsAsync(ByVal userState As Object)
        If (Me.GetCacheStatisticsOperationCompleted Is Nothing) Then
            Me.GetCacheStatisticsOperationCompleted = AddressOf Me.OnGetCacheStatisticsOperationCompleted
        End If
        Me.InvokeAsync("GetCacheStatistics", New Object(-1) {}, Me.GetCacheStatisticsOperationCompleted, userState)
    End Sub
    
    Private Sub OnGetCacheStatisticsOperationCompleted(ByVal arg As Object)
        If (Not (Me.GetCacheStatisticsCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent GetCacheStatisticsCompleted(Me, New GetCacheStatisticsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    ''' <summary>
    ''' Shadows the base method and forwards to it; pass the same userState object that was given to
    ''' the Async call to cancel that call.
    ''' </summary>
    Public Shadows Sub CancelAsync(ByVal userState As Object)
        MyBase.CancelAsync(userState)
    End Sub
    
    Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
        If ((url Is Nothing)  _
                    OrElse (url Is String.Empty)) Then
            ' Nothing counts as not local, so the constructor then takes the explicit-credentials
            ' branch.
            Return false
        End If
        ' A relative or malformed URL makes the Uri constructor throw UriFormatException, which
        ' escapes from the constructor or the Url setter.
        Dim wsUri As System.Uri = New System.Uri(url)
        If ((wsUri.Port >= 1024)  _
                    AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
            Return true
        End If
        Return false
    End Function
End Class

''' <summary>
''' XML payload for one revision returned by GetRevisions; each property maps to an element in the
''' service namespace, and Serializable also allows binary serialization.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.0.30319.233"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://services.belvono.com/sos2/autoupdate/2005/CurriculumRevisions")>  _
Public Class RevisionData
    
    Private contentField As String
    
    Private nameSpace_Field As String
    
    Private folderField As String
    
    Private filenameField As String
    
    ''' <summary>
    ''' A value type, so a reply without a version element leaves 0 rather than Nothing.
    ''' </summary>
    Private versionField As Integer
    
    Public Property Content() As String
        Get
            Return Me.contentField
        End Get
        Set
            Me.contentField = value
        End Set
    End Property
    
    Public Property NameSpace_() As String
        Get
            Return Me.nameSpace_Field
        End Get
        Set
            Me.nameSpace_Field = value
        End Set
    End Property
    
    Public Property Folder() As String
        Get
            Return Me.folderField
        End Get
        Set
            Me.folderField = value
        End Set
    End Property
    
    Public Property Filename() As String
        Get
            Return Me.filenameField
        End Get
        Set
            Me.filenameField = value
        End Set
    End Property
    
    Public Property Version() As Integer
        Get
            Return Me.versionField
        End Get
        Set
            Me.versionField = value
        End Set
    End Property
End Class

''' <summary>
''' Payload for GetMMRevisions replies and SetRevisions requests; same shape as RevisionData plus
''' Extension.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.0.30319.233"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://services.belvono.com/sos2/autoupdate/2005/CurriculumRevisions")>  _
Public Class MMRevisionData
    
    Private contentField As String
    
    Private nameSpace_Field As String
    
    Private folderField As String
    
    Private filenameField As String
    
    Private extensionField As String
    
    Private versionField As Integer
    
    Public Property Content() As String
        Get
            Return Me.contentField
        End Get
        Set
            Me.contentField = value
        End Set
    End Property
    
    Public Property NameSpace_() As String
        Get
            Return Me.nameSpace_Field
        End Get
        Set
            Me.nameSpace_Field = value
        End Set
    End Property
    
    Public Property Folder() As String
        Get
            Return Me.folderField
        End Get
        Set
            Me.folderField = value
        End Set
    End Property
    
    Public Property Filename() As String
        Get
            Return Me.filenameField
        End Get
        Set
            Me.filenameField = value
        End Set
    End Property
    
    Public Property Extension() As String
        Get
            Return Me.extensionField
        End Get
        Set
            Me.extensionField = value
        End Set
    End Property
    
    Public Property Version() As Integer
        Get
            Return Me.versionField
        End Get
        Set
            Me.versionField = value
        End Set
    End Property
End Class

''' <summary>
''' Handler signature for LoginCompleted; e.Result yields the Boolean.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.1")>  _
Public Delegate Sub LoginCompletedEventHandler(ByVal sender As Object, ByVal e As LoginCompletedEventArgs)

''' <summary>
''' Wraps the raw results array; Result calls RaiseExceptionIfNecessary first, which throws when
''' Error is set or the call was cancelled, and only then casts element 0.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.1"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code")>  _
Public Class LoginCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs
    
    Private results() As Object
    
    ''' <summary>
    ''' Friend, so code outside this assembly receives these args but cannot create them.
    ''' </summary>
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub
    
    Public ReadOnly Property Result() As Boolean
        Get
            Me.RaiseExceptionIfNecessary
            Return CType(Me.results(0),Boolean)
        End Get
    End Property
End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.1")>  _
Public Delegate Sub GetRevisionsCompletedEventHandler(ByVal sender As Object, ByVal e As GetRevisionsCompletedEventArgs)

<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.1"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code")>  _
Public Class GetRevisionsCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs
    
    Private results() As Object
    
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub
    
    ''' <summary>
    ''' Same guarded read as in LoginCompletedEventArgs, casting element 0 to this namespace's
    ''' RevisionData array.
    ''' </summary>
    Public ReadOnly Property Result() As RevisionData()
        Get
            Me.RaiseExceptionIfNecessary
            Return CType(Me.results(0),RevisionData())
        End Get
    End Property
End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.1")>  _
Public Delegate Sub GetMMRevisionsCompletedEventHandler(ByVal sender As Object, ByVal e As GetMMRevisionsCompletedEventArgs)

<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.1"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code")>  _
Public Class GetMMRevisionsCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs
    
    Private results() As Object
    
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub
    
    ''' <summary>
    ''' Guarded read that casts element 0 to an MMRevisionData array.
    ''' </summary>
    Public ReadOnly Property Result() As MMRevisionData()
        Get
            Me.RaiseExceptionIfNecessary
            Return CType(Me.results(0),MMRevisionData())
        End Get
    End Property
End Class

''' <summary>
''' Uses the base AsyncCompletedEventArgs because SetRevisions returns no value.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.1")>  _
Public Delegate Sub SetRevisionsCompletedEventHandler(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)

<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.1")>  _
Public Delegate Sub GetConnectionsCompletedEventHandler(ByVal sender As Object, ByVal e As GetConnectionsCompletedEventArgs)

<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.1"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code")>  _
Public Class GetConnectionsCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs
    
    Private results() As Object
    
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub
    
    ''' <summary>
    ''' Guarded read; element 0 holds the string array from GetConnections.
    ''' </summary>
    Public ReadOnly Property Result() As String()
        Get
            Me.RaiseExceptionIfNecessary
            Return CType(Me.results(0),String())
        End Get
    End Property
End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.1")>  _
Public Delegate Sub GetCacheStatisticsCompletedEventHandler(ByVal sender As Object, ByVal e As GetCacheStatisticsCompletedEventArgs)

<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.1"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code")>  _
Public Class GetCacheStatisticsCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs
    
    Private results() As Object
    
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub
    
    ''' <summary>
    ''' Guarded read; element 0 holds the string array from GetCacheStatistics.
    ''' </summary>
    Public ReadOnly Property Result() As String()
        Get
            Me.RaiseExceptionIfNecessary
            Return CType(Me.results(0),String())
        End Get
    End Property
End Class

End Namespace
