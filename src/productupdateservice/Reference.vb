' Calls a remote SOAP update service for a named product and version: one operation answers
' whether an update exists and the other returns its details. Each operation can be called
' blocking, which returns the first element of the reply array, or through the Async methods. An
' Async method hands a lazily created callback to InvokeAsync; that callback wraps the base
' class's completion data in a typed event-args object and raises the matching Completed event.
' The typed Result property rethrows any call error before it reads the value. The Url and
' UseDefaultCredentials shadows share one flag, so Windows credentials that were switched on
' automatically for a local endpoint are switched off again when the client moves to a remote one.
Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace productupdateservice
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.42"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="updatesSoap", [Namespace]:="http://www.gartano.com/productupdatesservice/updates")>  _
    Public Class updates
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Built on the first async call and reused for every later one, so repeated calls don't
        ''' allocate a new delegate.
        ''' </summary>
        Private IsProductUpdateAvailableOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetUpdateInformationOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' False only while default credentials reflect the automatic choice made for a local URL,
        ''' so the Url setter may still undo it. Any set through the shadowed property makes it
        ''' true.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        Public Sub New()
            MyBase.New
            ' The endpoint comes from application settings, and assigning it here runs the
            ' shadowed Url setter.
            Me.Url = Global.UpdateChecker.My.MySettings.Default.UpdateChecker_productupdateservice_updates
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                ' This assignment goes through the shadowed setter, which marks the choice as
                ' explicit, so the next line must clear the flag again. Without that, a later move
                ' to a remote URL would keep sending default credentials.
                Me.UseDefaultCredentials = true
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                ' For a remote starting URL the current credential setting is treated as
                ' deliberate, so later Url changes never alter it.
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                ' Checks the old URL before it is replaced. Default credentials are dropped only
                ' when moving from local to non-local while the setting is still the automatic
                ' one. For example, localhost:8080 to a remote host clears it, but localhost:8080
                ' to localhost:9000 does not.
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
                MyBase.UseDefaultCredentials = value
                ' Any caller assignment, even to the current value, stops the Url setter from
                ' overriding credentials later.
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        Public Event IsProductUpdateAvailableCompleted As IsProductUpdateAvailableCompletedEventHandler
        
        Public Event GetUpdateInformationCompleted As GetUpdateInformationCompletedEventHandler
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.gartano.com/productupdatesservice/updates/IsProductUpdateAvailab"& _ 
            "le", RequestNamespace:="http://www.gartano.com/productupdatesservice/updates", ResponseNamespace:="http://www.gartano.com/productupdatesservice/updates", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function IsProductUpdateAvailable(ByVal strProductName As String, ByVal strProductVersion As String) As Boolean
            ' In the wrapped literal style the arguments go out in this order under the
            ' operation's element, and the single return value comes back as element zero.
            Dim results() As Object = Me.Invoke("IsProductUpdateAvailable", New Object() {strProductName, strProductVersion})
            Return CType(results(0),Boolean)
        End Function
        
        Public Overloads Sub IsProductUpdateAvailableAsync(ByVal strProductName As String, ByVal strProductVersion As String)
            Me.IsProductUpdateAvailableAsync(strProductName, strProductVersion, Nothing)
        End Sub
        
        Public Overloads Sub IsProductUpdateAvailableAsync(ByVal strProductName As String, ByVal strProductVersion As String, ByVal userState As Object)
            ' The callback is created on first use, so the first async call and every later one
            ' share the same completion handler.
            If (Me.IsProductUpdateAvailableOperationCompleted Is Nothing) Then
                Me.IsProductUpdateAvailableOperationCompleted = AddressOf Me.OnIsProductUpdateAvailableOperationCompleted
            End If
            Me.InvokeAsync("IsProductUpdateAvailable", New Object() {strProductName, strProductVersion}, Me.IsProductUpdateAvailableOperationCompleted, userState)
        End Sub
        
        Private Sub OnIsProductUpdateAvailableOperationCompleted(ByVal arg As Object)
            ' The hidden VB event field is Nothing when no handler is attached, and in that case
            ' the completion result is silently discarded.
            If (Not (Me.IsProductUpdateAvailableCompletedEvent) Is Nothing) Then
                ' The argument InvokeAsync hands back always carries the results, error, cancel
                ' flag and caller's userState, which are copied into the typed args.
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent IsProductUpdateAvailableCompleted(Me, New IsProductUpdateAvailableCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.gartano.com/productupdatesservice/updates/GetUpdateInformation", RequestNamespace:="http://www.gartano.com/productupdatesservice/updates", ResponseNamespace:="http://www.gartano.com/productupdatesservice/updates", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetUpdateInformation(ByVal strProductName As String, ByVal strVersion As String) As clsUpdateInfo
            ' Same request shape as the availability check. The second parameter is sent under the
            ' name strVersion, matching this operation's contract.
            Dim results() As Object = Me.Invoke("GetUpdateInformation", New Object() {strProductName, strVersion})
            ' The serializer has already turned the reply into a clsUpdateInfo, so only a cast is
            ' needed.
            Return CType(results(0),clsUpdateInfo)
        End Function
        
        Public Overloads Sub GetUpdateInformationAsync(ByVal strProductName As String, ByVal strVersion As String)
            Me.GetUpdateInformationAsync(strProductName, strVersion, Nothing)
        End Sub
        
        Public Overloads Sub GetUpdateInformationAsync(ByVal strProductName As String, ByVal strVersion As String, ByVal userState As Object)
            ' The callback is lazily created in the same way as for the availability operation.
            If (Me.GetUpdateInformationOperationCompleted Is Nothing) Then
                Me.GetUpdateInformationOperationCompleted = AddressOf Me.OnGetUpdateInformationOperationCompleted
            End If
            Me.InvokeAsync("GetUpdateInformation", New Object() {strProductName, strVersion}, Me.GetUpdateInformationOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetUpdateInformationOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetUpdateInformationCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetUpdateInformationCompleted(Me, New GetUpdateInformationCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Cancels the pending async call that was started with the same userState object.
        ''' </summary>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            MyBase.CancelAsync(userState)
        End Sub
        
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            ' A non-empty string that is not an absolute URI makes this constructor throw.
            Dim wsUri As System.Uri = New System.Uri(url)
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            Return false
        End Function
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.42"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.gartano.com/productupdatesservice/updates")>  _
    Public Class clsUpdateInfo
        
        Private updateDescriptonField As String
        
        Private updateVersionField As String
        
        Private updateContentURLField As String
        
        Private updateFilesField() As String
        
        Private cRCFilesField() As String
        
        ''' <summary>
        ''' The spelling of the property name is the XML element name the serializer matches, so
        ''' renaming it would leave the value unfilled.
        ''' </summary>
        Public Property UpdateDescripton() As String
            Get
                Return Me.updateDescriptonField
            End Get
            Set
                Me.updateDescriptonField = value
            End Set
        End Property
        
        Public Property UpdateVersion() As String
            Get
                Return Me.updateVersionField
            End Get
            Set
                Me.updateVersionField = value
            End Set
        End Property
        
        Public Property UpdateContentURL() As String
            Get
                Return Me.updateContentURLField
            End Get
            Set
                Me.updateContentURLField = value
            End Set
        End Property
        
        ''' <summary>
        ''' An array of strings filled from the reply, which stays Nothing if the element is absent.
        ''' </summary>
        Public Property UpdateFiles() As String()
            Get
                Return Me.updateFilesField
            End Get
            Set
                Me.updateFilesField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Kept separately from UpdateFiles. Nothing in this class ties the two arrays' lengths or
        ''' order together.
        ''' </summary>
        Public Property CRCFiles() As String()
            Get
                Return Me.cRCFilesField
            End Get
            Set
                Me.cRCFilesField = value
            End Set
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.42")>  _
    Public Delegate Sub IsProductUpdateAvailableCompletedEventHandler(ByVal sender As Object, ByVal e As IsProductUpdateAvailableCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.42"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class IsProductUpdateAvailableCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        ''' <summary>
        ''' Friend, so only the proxy's completion callback creates these, passing the raw reply
        ''' array.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As Boolean
            Get
                ' Throws when the call failed or was cancelled, so a faulted call is never read as
                ' False.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),Boolean)
            End Get
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.42")>  _
    Public Delegate Sub GetUpdateInformationCompletedEventHandler(ByVal sender As Object, ByVal e As GetUpdateInformationCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.42"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class GetUpdateInformationCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        ''' <summary>
        ''' Holds the raw reply array until Result is read.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As clsUpdateInfo
            Get
                ' Throws for a failed or cancelled call before the cast, so Result never reads a
                ' missing reply.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),clsUpdateInfo)
            End Get
        End Property
    End Class
End Namespace
