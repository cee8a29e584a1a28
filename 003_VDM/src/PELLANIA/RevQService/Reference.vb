' Wraps a SOAP web service with five operations: a credential test, three CSV imports and a report
' query. Each operation can be called in two ways. The blocking call uses Invoke and returns a
' WebServiceResponse. The async overloads use InvokeAsync, which calls a private callback, which
' raises a Completed event whose arguments expose Result. The four operations other than the
' credential test also send the WebServiceUserProfileValue header, so that property has to be set
' before they are called. The Url and UseDefaultCredentials properties share a flag that decides
' whether moving off a localhost address switches default credentials off.
Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace PELLANIA.RevQService
    
    ''' <summary>
    ''' SOAP client for the service. Each operation has a blocking call, async overloads, and a
    ''' completion event raised when an async call finishes.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9037.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="RevQ Web ServiceSoap", [Namespace]:="http://www.revq.com/")>  _
    Public Class RevQWebService
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' One cached completion delegate per operation. Each stays Nothing until the first async
        ''' call of its operation and is then reused.
        ''' </summary>
        Private TestCredentialsOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Holds whatever profile was last assigned. All four header-bearing operations read it at
        ''' call time, so one value is shared by every call made on this instance.
        ''' </summary>
        Private webServiceUserProfileValueField As WebServiceUserProfile
        
        Private ImportDebtorCSVOperationCompleted As System.Threading.SendOrPostCallback
        
        Private ImportPaymentCSVOperationCompleted As System.Threading.SendOrPostCallback
        
        Private ImportAdjustmentCSVOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetReportsDataServiceOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' False only when the constructor found a local Url and nothing has set
        ''' UseDefaultCredentials since. Every other path leaves it True, and once True nothing in
        ''' this class sets it back.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        ''' <summary>
        ''' Reads the endpoint from application settings, then decides whether default Windows
        ''' credentials go with requests.
        ''' </summary>
        Public Sub New()
            MyBase.New
            ' This assignment goes through the Url setter below. On a new instance the old
            ' MyBase.Url is not a local address, so the setter never clears credentials here.
            Me.Url = Global.My.MySettings.Default.PELLANIA_RevQService_RevQ_x0020_Web_x0020_Service
            ' If the settings value is not an absolute URI, the parse inside
            ' IsLocalFileSystemWebService throws, and construction fails.
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                Me.UseDefaultCredentials = true
                ' This must come after the line above. Setting UseDefaultCredentials through the
                ' property marks it as explicit, and this line clears that mark again. Without the
                ' reset, a later move to a non-local Url would keep sending default credentials.
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                ' For a remote endpoint, the flag is marked as if the caller had chosen. The Url
                ' setter will then never change credentials on this instance.
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        ''' <summary>
        ''' Header value sent with every operation marked with
        ''' SoapHeader("WebServiceUserProfileValue").
        ''' </summary>
        Public Property WebServiceUserProfileValue() As WebServiceUserProfile
            Get
                Return Me.webServiceUserProfileValueField
            End Get
            Set
                Me.webServiceUserProfileValueField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Overloads hides the base Url by name and signature. Code that holds this object as a
        ''' SoapHttpClientProtocol sets the base Url directly and skips the credential check below.
        ''' </summary>
        Public Overloads Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                ' Default credentials are switched off only when three things hold: the current
                ' Url is local, the new Url is not, and the caller never set
                ' UseDefaultCredentials. This test reads MyBase.Url, so it has to run before the
                ' assignment below replaces it.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    ' Example: the current Url is localhost on port 8080 and the new one is a
                    ' remote host on port 80. The constructor had set default credentials on and
                    ' the flag is still False, so they are turned off here.
                    MyBase.UseDefaultCredentials = false
                End If
                MyBase.Url = value
            End Set
        End Property
        
        ''' <summary>
        ''' Like Url, this property hides the base member. Assigning through a base-typed reference
        ''' does not set the flag.
        ''' </summary>
        Public Overloads Property UseDefaultCredentials() As Boolean
            Get
                Return MyBase.UseDefaultCredentials
            End Get
            Set
                MyBase.UseDefaultCredentials = value
                ' Recording an explicit choice stops later Url changes from overriding the
                ' caller's credential setting.
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        ''' <summary>
        ''' One event per operation. Each is raised only from that operation's completion callback,
        ''' so blocking calls never raise it.
        ''' </summary>
        Public Event TestCredentialsCompleted As TestCredentialsCompletedEventHandler
        
        Public Event ImportDebtorCSVCompleted As ImportDebtorCSVCompletedEventHandler
        
        Public Event ImportPaymentCSVCompleted As ImportPaymentCSVCompletedEventHandler
        
        Public Event ImportAdjustmentCSVCompleted As ImportAdjustmentCSVCompletedEventHandler
        
        Public Event GetReportsDataServiceCompleted As GetReportsDataServiceCompletedEventHandler
        
        ''' <summary>
        ''' The call name, the action URI and the parameter names set the wrapped literal request
        ''' elements. Renaming any of them changes what is sent to the service.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.revq.com/TestCredentials", RequestNamespace:="http://www.revq.com/", ResponseNamespace:="http://www.revq.com/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function TestCredentials(ByVal username As String, ByVal password As String, ByVal organizationName As String) As WebServiceResponse
            ' The array order must match the parameter order of the method. The service's single
            ' return value comes back as results(0).
            Dim results() As Object = Me.Invoke("TestCredentials", New Object() {username, password, organizationName})
            ' The response is the first and only element of the result array. Invoke raises a
            ' SoapException when the service returns a fault, so this line is reached only on a
            ' normal reply.
            Return CType(results(0),WebServiceResponse)
        End Function
        
        Public Overloads Sub TestCredentialsAsync(ByVal username As String, ByVal password As String, ByVal organizationName As String)
            ' Calls made through this overload use Nothing as userState, so they cannot be picked
            ' out on their own by CancelAsync.
            Me.TestCredentialsAsync(username, password, organizationName, Nothing)
        End Sub
        
        Public Overloads Sub TestCredentialsAsync(ByVal username As String, ByVal password As String, ByVal organizationName As String, ByVal userState As Object)
            ' The completion callback is created on first use and then reused by every later async
            ' call of this operation.
            If (Me.TestCredentialsOperationCompleted Is Nothing) Then
                Me.TestCredentialsOperationCompleted = AddressOf Me.OnTestCredentialsOperationCompleted
            End If
            ' InvokeAsync returns at once. If a non-Nothing userState is already in use by a
            ' pending call on this instance, InvokeAsync throws instead of starting a second call.
            Me.InvokeAsync("TestCredentials", New Object() {username, password, organizationName}, Me.TestCredentialsOperationCompleted, userState)
        End Sub
        
        Private Sub OnTestCredentialsOperationCompleted(ByVal arg As Object)
            ' With no handler attached, the completion is dropped, including any error or
            ' cancellation it carries.
            If (Not (Me.TestCredentialsCompletedEvent) Is Nothing) Then
                ' InvokeAsync hands back an InvokeCompletedEventArgs, so this cast matches what
                ' the callback receives.
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The callback is a SendOrPostCallback that InvokeAsync posts through the
                ' synchronization context captured when the call started. Handlers therefore run
                ' on that context, for example the UI thread in a forms application.
                RaiseEvent TestCredentialsCompleted(Me, New TestCredentialsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' The string must match the name of the WebServiceUserProfileValue property, because the
        ''' header member is found by that name. Set that property before calling, so the profile
        ''' goes out as a SOAP header with this request.
        ''' </summary>
        <System.Web.Services.Protocols.SoapHeaderAttribute("WebServiceUserProfileValue"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.revq.com/ImportDebtorCSV", RequestNamespace:="http://www.revq.com/", ResponseNamespace:="http://www.revq.com/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function ImportDebtorCSV(ByVal importTemplateName As String, ByVal importData As String, ByVal allowMerge As Boolean, ByVal overwriteExistingData As Boolean) As WebServiceResponse
            ' The four values go out as child elements in this order. The CSV content travels as
            ' one string element, and the two Booleans travel as their own elements.
            Dim results() As Object = Me.Invoke("ImportDebtorCSV", New Object() {importTemplateName, importData, allowMerge, overwriteExistingData})
            Return CType(results(0),WebServiceResponse)
        End Function
        
        Public Overloads Sub ImportDebtorCSVAsync(ByVal importTemplateName As String, ByVal importData As String, ByVal allowMerge As Boolean, ByVal overwriteExistingData As Boolean)
            ' Calls made through this overload use Nothing as userState, so CancelAsync cannot
            ' target them one by one.
            Me.ImportDebtorCSVAsync(importTemplateName, importData, allowMerge, overwriteExistingData, Nothing)
        End Sub
        
        Public Overloads Sub ImportDebtorCSVAsync(ByVal importTemplateName As String, ByVal importData As String, ByVal allowMerge As Boolean, ByVal overwriteExistingData As Boolean, ByVal userState As Object)
            ' The callback is created lazily, in the same way as for TestCredentials.
            If (Me.ImportDebtorCSVOperationCompleted Is Nothing) Then
                Me.ImportDebtorCSVOperationCompleted = AddressOf Me.OnImportDebtorCSVOperationCompleted
            End If
            Me.InvokeAsync("ImportDebtorCSV", New Object() {importTemplateName, importData, allowMerge, overwriteExistingData}, Me.ImportDebtorCSVOperationCompleted, userState)
        End Sub
        
        Private Sub OnImportDebtorCSVOperationCompleted(ByVal arg As Object)
            ' With no subscriber, any result, error or cancellation of this import is dropped.
            If (Not (Me.ImportDebtorCSVCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The arguments wrap the raw result array. Nothing is read from it until a handler
                ' reads Result.
                RaiseEvent ImportDebtorCSVCompleted(Me, New ImportDebtorCSVCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapHeaderAttribute("WebServiceUserProfileValue"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.revq.com/ImportPaymentCSV", RequestNamespace:="http://www.revq.com/", ResponseNamespace:="http://www.revq.com/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function ImportPaymentCSV(ByVal importTemplateName As String, ByVal importData As String) As WebServiceResponse
            ' The WebServiceUserProfileValue header goes with the two parameters. Payment import
            ' takes only a template name and the data, without the merge or overwrite flags.
            Dim results() As Object = Me.Invoke("ImportPaymentCSV", New Object() {importTemplateName, importData})
            Return CType(results(0),WebServiceResponse)
        End Function
        
        Public Overloads Sub ImportPaymentCSVAsync(ByVal importTemplateName As String, ByVal importData As String)
            ' Calls made through this overload use Nothing as userState.
            Me.ImportPaymentCSVAsync(importTemplateName, importData, Nothing)
        End Sub
        
        Public Overloads Sub ImportPaymentCSVAsync(ByVal importTemplateName As String, ByVal importData As String, ByVal userState As Object)
            If (Me.ImportPaymentCSVOperationCompleted Is Nothing) Then
                Me.ImportPaymentCSVOperationCompleted = AddressOf Me.OnImportPaymentCSVOperationCompleted
            End If
            ' The same userState rule applies here: two pending payment imports cannot share one
            ' non-Nothing state object.
            Me.InvokeAsync("ImportPaymentCSV", New Object() {importTemplateName, importData}, Me.ImportPaymentCSVOperationCompleted, userState)
        End Sub
        
        Private Sub OnImportPaymentCSVOperationCompleted(ByVal arg As Object)
            ' Without a handler, completions of payment imports are lost silently.
            If (Not (Me.ImportPaymentCSVCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent ImportPaymentCSVCompleted(Me, New ImportPaymentCSVCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapHeaderAttribute("WebServiceUserProfileValue"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.revq.com/ImportAdjustmentCSV", RequestNamespace:="http://www.revq.com/", ResponseNamespace:="http://www.revq.com/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function ImportAdjustmentCSV(ByVal importTemplateName As String, ByVal importData As String) As WebServiceResponse
            ' This has the same shape as ImportPaymentCSV. Only the operation name and action URI
            ' differ, so the service tells the two apart by those alone.
            Dim results() As Object = Me.Invoke("ImportAdjustmentCSV", New Object() {importTemplateName, importData})
            Return CType(results(0),WebServiceResponse)
        End Function
        
        Public Overloads Sub ImportAdjustmentCSVAsync(ByVal importTemplateName As String, ByVal importData As String)
            ' This overload uses Nothing as userState.
            Me.ImportAdjustmentCSVAsync(importTemplateName, importData, Nothing)
        End Sub
        
        Public Overloads Sub ImportAdjustmentCSVAsync(ByVal importTemplateName As String, ByVal importData As String, ByVal userState As Object)
            ' The callback field for adjustments is filled on first use.
            If (Me.ImportAdjustmentCSVOperationCompleted Is Nothing) Then
                Me.ImportAdjustmentCSVOperationCompleted = AddressOf Me.OnImportAdjustmentCSVOperationCompleted
            End If
            Me.InvokeAsync("ImportAdjustmentCSV", New Object() {importTemplateName, importData}, Me.ImportAdjustmentCSVOperationCompleted, userState)
        End Sub
        
        Private Sub OnImportAdjustmentCSVOperationCompleted(ByVal arg As Object)
            ' Without a handler, adjustment import results are lost.
            If (Not (Me.ImportAdjustmentCSVCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent ImportAdjustmentCSVCompleted(Me, New ImportAdjustmentCSVCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' This method takes credentials both as parameters and through the
        ''' WebServiceUserProfileValue header.
        ''' </summary>
        <System.Web.Services.Protocols.SoapHeaderAttribute("WebServiceUserProfileValue"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.revq.com/GetReportsDataService", RequestNamespace:="http://www.revq.com/", ResponseNamespace:="http://www.revq.com/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetReportsDataService(ByVal username As String, ByVal password As String, ByVal organizationName As String, ByVal query As String) As WebServiceResponse
            ' The query string is passed as one element after the three sign-in values, and the
            ' header profile is attached as well.
            Dim results() As Object = Me.Invoke("GetReportsDataService", New Object() {username, password, organizationName, query})
            Return CType(results(0),WebServiceResponse)
        End Function
        
        Public Overloads Sub GetReportsDataServiceAsync(ByVal username As String, ByVal password As String, ByVal organizationName As String, ByVal query As String)
            ' This overload uses Nothing as userState, so these report calls cannot be cancelled
            ' one by one.
            Me.GetReportsDataServiceAsync(username, password, organizationName, query, Nothing)
        End Sub
        
        Public Overloads Sub GetReportsDataServiceAsync(ByVal username As String, ByVal password As String, ByVal organizationName As String, ByVal query As String, ByVal userState As Object)
            ' The callback is created once and then reused by later report queries.
            If (Me.GetReportsDataServiceOperationCompleted Is Nothing) Then
                Me.GetReportsDataServiceOperationCompleted = AddressOf Me.OnGetReportsDataServiceOperationCompleted
            End If
            Me.InvokeAsync("GetReportsDataService", New Object() {username, password, organizationName, query}, Me.GetReportsDataServiceOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetReportsDataServiceOperationCompleted(ByVal arg As Object)
            ' The completion is dropped when no handler is attached.
            If (Not (Me.GetReportsDataServiceCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The event arguments type for this operation is built from the same four parts of
                ' InvokeCompletedEventArgs as the other operations.
                RaiseEvent GetReportsDataServiceCompleted(Me, New GetReportsDataServiceCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Cancels the pending call started with this same userState object. Calls begun with a
        ''' Nothing userState cannot be targeted here.
        ''' </summary>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            ' This passes straight to the base class. Shadows hides the base method by name, and
            ' the behavior does not change.
            MyBase.CancelAsync(userState)
        End Sub
        
        ''' <summary>
        ''' Returns True only for a host named localhost, in any letter case, on a port of 1024 or
        ''' higher. Example: localhost on port 8080 gives True. localhost with no port uses 80 for
        ''' http, so it gives False. A loopback IP address also gives False, because only the host
        ''' name is compared.
        ''' </summary>
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            ' Nothing returns False here without any parsing.
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            ' The Uri constructor throws for a relative or malformed string, so callers get an
            ' exception rather than False.
            Dim wsUri As System.Uri = New System.Uri(url)
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            Return false
        End Function
    End Class
    
    ''' <summary>
    ''' Sign-in details sent as a SOAP header rather than as method parameters.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9037.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.revq.com/"),  _
     System.Xml.Serialization.XmlRootAttribute([Namespace]:="http://www.revq.com/", IsNullable:=false)>  _
    Public Class WebServiceUserProfile
        Inherits System.Web.Services.Protocols.SoapHeader
        
        ''' <summary>
        ''' Plain backing fields, each serialized as a child element of the header.
        ''' </summary>
        Private usernameField As String
        
        Private passwordField As String
        
        Private organizationNameField As String
        
        ''' <summary>
        ''' Receives attributes on the header element that match no property. Serialization writes
        ''' them back out.
        ''' </summary>
        Private anyAttrField() As System.Xml.XmlAttribute
        
        ''' <summary>
        ''' Sent in clear text within the SOAP header, as are Password and OrganizationName.
        ''' </summary>
        Public Property Username() As String
            Get
                Return Me.usernameField
            End Get
            Set
                Me.usernameField = value
            End Set
        End Property
        
        ''' <summary>
        ''' This value is serialized into every request that carries this header.
        ''' </summary>
        Public Property Password() As String
            Get
                Return Me.passwordField
            End Get
            Set
                Me.passwordField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Sent with Username and Password to identify the account.
        ''' </summary>
        Public Property OrganizationName() As String
            Get
                Return Me.organizationNameField
            End Get
            Set
                Me.organizationNameField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Keeps any extra attributes on the header element that have no matching property, so they
        ''' are neither rejected nor lost during deserialization.
        ''' </summary>
        <System.Xml.Serialization.XmlAnyAttributeAttribute()>  _
        Public Property AnyAttr() As System.Xml.XmlAttribute()
            Get
                Return Me.anyAttrField
            End Get
            Set
                Me.anyAttrField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' The common result type for all five operations. The caller decides between Message and
    ''' Dataset by looking at Status.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.9037.0"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.revq.com/")>  _
    Public Class WebServiceResponse
        
        ''' <summary>
        ''' The enum value is serialized by name. A reply with a name that StatusCode does not
        ''' define fails deserialization.
        ''' </summary>
        Private statusField As StatusCode
        
        Private messageField As String
        
        ''' <summary>
        ''' Carries tabular output, for example from the report query. It stays Nothing when the
        ''' reply has no dataset element.
        ''' </summary>
        Private datasetField As System.Data.DataSet
        
        ''' <summary>
        ''' Being a value type, it holds the enum's default when the reply omits it.
        ''' </summary>
        Public Property Status() As StatusCode
            Get
                Return Me.statusField
            End Get
            Set
                Me.statusField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Text returned by the service, for example describing the outcome of a call.
        ''' </summary>
        Public Property Message() As String
            Get
                Return Me.messageField
            End Get
            Set
                Me.messageField = value
            End Set
        End Property
        
        ''' <summary>
        ''' The DataSet is read and written in its own XML form, schema included, inside the
        ''' response.
        ''' </summary>
        Public Property Dataset() As System.Data.DataSet
            Get
                Return Me.datasetField
            End Get
            Set
                Me.datasetField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Wraps the completed TestCredentials call for handlers of TestCredentialsCompleted.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9037.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class TestCredentialsCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' The array holds what InvokeCompletedEventArgs.Results held. On a normal reply the
        ''' response is its first element.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' Only code in this assembly creates these arguments, from the parts of
        ''' InvokeCompletedEventArgs.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            ' The base class stores the error, the cancellation flag and the state, which
            ' RaiseExceptionIfNecessary checks later.
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As WebServiceResponse
            Get
                ' This throws if the call failed, with the error as the inner exception of a
                ' TargetInvocationException. It throws InvalidOperationException if the call was
                ' cancelled. Check Error and Cancelled before reading Result.
                Me.RaiseExceptionIfNecessary
                ' When the call succeeded but the reply body held no response, the cast gives
                ' Nothing.
                Return CType(Me.results(0),WebServiceResponse)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Wraps the completed debtor import for handlers of ImportDebtorCSVCompleted.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9037.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class ImportDebtorCSVCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Holds the raw result array from the completed call.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' Only the debtor import callback of this client creates these arguments.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As WebServiceResponse
            Get
                ' Throws if the call failed or was cancelled, in the same way as
                ' TestCredentialsCompletedEventArgs.Result.
                Me.RaiseExceptionIfNecessary
                ' The response is the first array element. It can be Nothing.
                Return CType(Me.results(0),WebServiceResponse)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Wraps the completed payment import for handlers of ImportPaymentCSVCompleted.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9037.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class ImportPaymentCSVCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Holds the raw result array from the completed call.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' Only the payment import callback of this client creates these arguments.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As WebServiceResponse
            Get
                ' Check Error and Cancelled before reading Result, or this call throws.
                Me.RaiseExceptionIfNecessary
                ' The response is the first array element. It can be Nothing.
                Return CType(Me.results(0),WebServiceResponse)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Wraps the completed adjustment import for handlers of ImportAdjustmentCSVCompleted.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.9037.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class ImportAdjustmentCSVCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Holds the raw result array from the completed call.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' Only the adjustment import callback of this client creates these arguments.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As WebServiceResponse
            Get
                ' Throws if the call failed or was cancelled, so read Error and Cancelled first.
                Me.RaiseExceptionIfNecessary
                ' The response is the first array element. It can be Nothing.
                Return CType(Me.results(0),WebServiceResponse)
            End Get
        End Property
    End Class
    
End Namespace
