' Provides the SOAP client for a remote web service with three operations: GetToken exchanges an
' authorization code for an integer, GetVersionContainer fetches a version number with a set of
' queries, and Synchronize uploads client query results. Each operation has a blocking form built
' on Invoke and asynchronous forms built on InvokeAsync, whose shared callback wraps the
' completion data in typed event arguments and raises a per-operation event. The shadowed Url and
' UseDefaultCredentials properties work with a flag to turn default credentials on automatically
' for a localhost endpoint and off again when the endpoint moves away. The remaining classes are
' plain property bags that the XML serializer maps to and from the request and response bodies.
Option Strict On
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace galrenor
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.3053"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="wswsSoap", [Namespace]:="http://tempuri.org/wsws/wsws")>  _
    Public Class wsws
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Each of these callback fields starts as Nothing and is bound to its handler on the first
        ''' asynchronous call, so later calls reuse the same delegate.
        ''' </summary>
        Private GetTokenOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetVersionContainerOperationCompleted As System.Threading.SendOrPostCallback
        
        Private SynchronizeOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' False only while default credentials were switched on by the constructor rather than by
        ''' a caller; the Url setter relies on this to know whether it may switch them off again.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        Public Sub New()
            MyBase.New
            ' The endpoint comes from the WebStatus_galrenor_wsws application setting, so changing
            ' servers is a settings change. This goes through the shadowed Url setter while the
            ' flag below is still False.
            Me.Url = My.MySettings.Default.WebStatus_galrenor_wsws
            ' For example, an endpoint with host localhost and port 8080 passes the local test, so
            ' default credentials are enabled while the flag stays False; the same host on port 80
            ' takes the Else branch.
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                Me.UseDefaultCredentials = true
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                ' With the flag True, later Url changes never touch the credential setting.
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        ''' <summary>
        ''' The old value is tested before it is overwritten, so the credential rule compares where
        ''' the client was pointing with where it is going.
        ''' </summary>
        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                ' Worked case: the constructor auto-enabled credentials for localhost on port
                ' 8080, and the caller now sets a remote host; the old URL is local, the flag is
                ' False and the new URL is not local, so credentials are disabled. Had the caller
                ' ever assigned UseDefaultCredentials, the flag would be True and the setting
                ' would be left alone.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    MyBase.UseDefaultCredentials = false
                End If
                MyBase.Url = value
            End Set
        End Property
        
        ''' <summary>
        ''' Any assignment, including False, counts as an explicit choice that the Url setter will
        ''' no longer override.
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
        ''' These events fire only for the asynchronous forms; the blocking forms return their
        ''' results directly.
        ''' </summary>
        Public Event GetTokenCompleted As GetTokenCompletedEventHandler
        
        Public Event GetVersionContainerCompleted As GetVersionContainerCompletedEventHandler
        
        Public Event SynchronizeCompleted As SynchronizeCompletedEventHandler
        
        ''' <summary>
        ''' Invoke serializes the argument into a wrapped, literal SOAP body and blocks until the
        ''' reply arrives; the returned array holds the response values in order, so element 0 is
        ''' the integer result. Faults and transport errors come back as exceptions from Invoke.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/wsws/wsws/GetToken", RequestNamespace:="http://tempuri.org/wsws/wsws", ResponseNamespace:="http://tempuri.org/wsws/wsws", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetToken(ByVal sAuthorizationCode As String) As Integer
            Dim results() As Object = Me.Invoke("GetToken", New Object() {sAuthorizationCode})
            Return CType(results(0),Integer)
        End Function
        
        ''' <summary>
        ''' Passes Nothing as the user state, so the call cannot be singled out later through
        ''' CancelAsync by a state object.
        ''' </summary>
        Public Overloads Sub GetTokenAsync(ByVal sAuthorizationCode As String)
            Me.GetTokenAsync(sAuthorizationCode, Nothing)
        End Sub
        
        ''' <summary>
        ''' The user state travels with the request and comes back in the completion event, letting
        ''' a caller tell overlapping calls apart.
        ''' </summary>
        Public Overloads Sub GetTokenAsync(ByVal sAuthorizationCode As String, ByVal userState As Object)
            If (Me.GetTokenOperationCompleted Is Nothing) Then
                Me.GetTokenOperationCompleted = AddressOf Me.OnGetTokenOperationCompleted
            End If
            Me.InvokeAsync("GetToken", New Object() {sAuthorizationCode}, Me.GetTokenOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Handlers are detected through the event's hidden backing field; with no subscriber the
        ''' completed result is simply dropped.
        ''' </summary>
        Private Sub OnGetTokenOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetTokenCompletedEvent) Is Nothing) Then
                ' The raw results array is handed on unread; it is unpacked only when a handler
                ' reads Result, after the error and cancel checks.
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetTokenCompleted(Me, New GetTokenCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/wsws/wsws/GetVersionContainer", RequestNamespace:="http://tempuri.org/wsws/wsws", ResponseNamespace:="http://tempuri.org/wsws/wsws", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetVersionContainer(ByVal cdVersion As String, ByVal authCode As String) As VersionContainer
            ' The two arguments are sent in this order, which must match the parameter order of
            ' the service operation.
            Dim results() As Object = Me.Invoke("GetVersionContainer", New Object() {cdVersion, authCode})
            Return CType(results(0),VersionContainer)
        End Function
        
        Public Overloads Sub GetVersionContainerAsync(ByVal cdVersion As String, ByVal authCode As String)
            Me.GetVersionContainerAsync(cdVersion, authCode, Nothing)
        End Sub
        
        Public Overloads Sub GetVersionContainerAsync(ByVal cdVersion As String, ByVal authCode As String, ByVal userState As Object)
            If (Me.GetVersionContainerOperationCompleted Is Nothing) Then
                Me.GetVersionContainerOperationCompleted = AddressOf Me.OnGetVersionContainerOperationCompleted
            End If
            Me.InvokeAsync("GetVersionContainer", New Object() {cdVersion, authCode}, Me.GetVersionContainerOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetVersionContainerOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetVersionContainerCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetVersionContainerCompleted(Me, New GetVersionContainerCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Has no return value, so the reply from Invoke is ignored; a failure is seen only as an
        ''' exception.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org/wsws/wsws/Synchronize", RequestNamespace:="http://tempuri.org/wsws/wsws", ResponseNamespace:="http://tempuri.org/wsws/wsws", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Sub Synchronize(ByVal clientDataContainer As ClientDataContainer)
            Me.Invoke("Synchronize", New Object() {clientDataContainer})
        End Sub
        
        Public Overloads Sub SynchronizeAsync(ByVal clientDataContainer As ClientDataContainer)
            Me.SynchronizeAsync(clientDataContainer, Nothing)
        End Sub
        
        Public Overloads Sub SynchronizeAsync(ByVal clientDataContainer As ClientDataContainer, ByVal userState As Object)
            If (Me.SynchronizeOperationCompleted Is Nothing) Then
                Me.SynchronizeOperationCompleted = AddressOf Me.OnSynchronizeOperationCompleted
            End If
            Me.InvokeAsync("Synchronize", New Object() {clientDataContainer}, Me.SynchronizeOperationCompleted, userState)
        End Sub
        
        Private Sub OnSynchronizeOperationCompleted(ByVal arg As Object)
            If (Not (Me.SynchronizeCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The plain completion arguments are used because there is no result to expose,
                ' only error, cancellation and user state.
                RaiseEvent SynchronizeCompleted(Me, New System.ComponentModel.AsyncCompletedEventArgs(invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Forwards to the base implementation, which stops the pending call started with the same
        ''' user state; its completion event then reports Cancelled.
        ''' </summary>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            MyBase.CancelAsync(userState)
        End Sub
        
        ''' <summary>
        ''' Counts an endpoint as local only when its host is textually localhost, ignoring case,
        ''' and its port is 1024 or higher. A numeric loopback address therefore does not qualify,
        ''' and a string that cannot be parsed as an absolute URI makes the Uri constructor throw,
        ''' which reaches the constructor or Url setter.
        ''' </summary>
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                ' A Nothing URL is treated as not local, so the Url setter can compare against an
                ' unset base URL.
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
    
    ''' <summary>
    ''' Response type of GetVersionContainer, pairing a version number with the queries that belong
    ''' to it.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.3053"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://tempuri.org/wsws/wsws")>  _
    Public Class VersionContainer
        
        Private queriesField() As QueryContainer
        
        Private versionNumberField As String
        
        Public Property Queries() As QueryContainer()
            Get
                Return Me.queriesField
            End Get
            Set
                Me.queriesField = value
            End Set
        End Property
        
        Public Property VersionNumber() As String
            Get
                Return Me.versionNumberField
            End Get
            Set
                Me.versionNumberField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Describes one query sent by the server: the entity it concerns, the name of the key field on
    ''' the client side and the query text, all held as strings.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.3053"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://tempuri.org/wsws/wsws")>  _
    Public Class QueryContainer
        
        Private entityNameField As String
        
        Private clientKeyFieldField As String
        
        Private queryField As String
        
        Public Property EntityName() As String
            Get
                Return Me.entityNameField
            End Get
            Set
                Me.entityNameField = value
            End Set
        End Property
        
        Public Property ClientKeyField() As String
            Get
                Return Me.clientKeyFieldField
            End Get
            Set
                Me.clientKeyFieldField = value
            End Set
        End Property
        
        Public Property Query() As String
            Get
                Return Me.queryField
            End Get
            Set
                Me.queryField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Carries one entity's data back to the server inside a ClientDataContainer, with its key
    ''' field name, the data, its schema and a hash, all serialized as strings.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.3053"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://tempuri.org/wsws/wsws")>  _
    Public Class ClientQueryResult
        
        Private entityNameField As String
        
        Private clientKeyFieldField As String
        
        Private clientDataField As String
        
        Private schemaField As String
        
        Private hashField As String
        
        Public Property EntityName() As String
            Get
                Return Me.entityNameField
            End Get
            Set
                Me.entityNameField = value
            End Set
        End Property
        
        Public Property ClientKeyField() As String
            Get
                Return Me.clientKeyFieldField
            End Get
            Set
                Me.clientKeyFieldField = value
            End Set
        End Property
        
        Public Property ClientData() As String
            Get
                Return Me.clientDataField
            End Get
            Set
                Me.clientDataField = value
            End Set
        End Property
        
        Public Property Schema() As String
            Get
                Return Me.schemaField
            End Get
            Set
                Me.schemaField = value
            End Set
        End Property
        
        Public Property Hash() As String
            Get
                Return Me.hashField
            End Get
            Set
                Me.hashField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Request body of Synchronize, bundling the authorization code with the array of per-entity
    ''' results so one call uploads everything.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.3053"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://tempuri.org/wsws/wsws")>  _
    Public Class ClientDataContainer
        
        Private authCodeField As String
        
        Private clientDataField() As ClientQueryResult
        
        Public Property AuthCode() As String
            Get
                Return Me.authCodeField
            End Get
            Set
                Me.authCodeField = value
            End Set
        End Property
        
        Public Property ClientData() As ClientQueryResult()
            Get
                Return Me.clientDataField
            End Get
            Set
                Me.clientDataField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Keeps the raw results array so that the typed Result property can unpack it on demand.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.3053"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class GetTokenCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        ''' <summary>
        ''' Friend so that only code in this assembly, namely the completion callback, creates these
        ''' arguments.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As Integer
            Get
                ' Throws when the call failed or was cancelled, before the array is indexed, so a
                ' handler never reads a result from a failed call.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),Integer)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Same pattern as the token arguments, but Result unpacks a VersionContainer.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.3053"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class GetVersionContainerCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As VersionContainer
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),VersionContainer)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Handler signatures for the three completion events; Synchronize reuses the standard
    ''' completion arguments because it returns nothing.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.3053")>  _
    Public Delegate Sub GetTokenCompletedEventHandler(ByVal sender As Object, ByVal e As GetTokenCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.3053")>  _
    Public Delegate Sub GetVersionContainerCompletedEventHandler(ByVal sender As Object, ByVal e As GetVersionContainerCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.3053")>  _
    Public Delegate Sub SynchronizeCompletedEventHandler(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)
    
End Namespace
