' Wraps a remote SOAP service in a client class. Each method serializes its arguments into a
' document-literal request, sends it to the configured endpoint and turns the reply into typed
' values. Every operation has two forms: a blocking one that calls Invoke and unpacks the result
' array, and an Async one that calls InvokeAsync and later raises a matching Completed event with
' a typed event-args object. BQConnection is the data record the service returns from the connect
' calls and accepts back in SaveSyncSettings. The constructor, Url and UseDefaultCredentials share
' one flag, so default credentials stay on only while the endpoint is a localhost address on a
' high port and the caller has not chosen otherwise.
Option Strict Off
Option Explicit On

Namespace BQOHost2011WebServices
    
    ''' <summary>
    ''' The binding name and namespace here, together with each method's SoapDocumentMethod
    ''' attribute, set the SOAP action header and the XML element names placed on the wire. They
    ''' have to stay in step with the service contract for requests to be understood.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.5420"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="BQOHost2011WebServicesSoap", [Namespace]:="http://VelroVioOnlineHost/")>  _
    Public Class BQOHost2011WebServices
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Callback reused for every DBConnect async call. It is created lazily on the first call
        ''' and then handed to InvokeAsync each time; the five fields below follow the same pattern
        ''' for their own operations.
        ''' </summary>
        Private DBConnectOperationCompleted As System.Threading.SendOrPostCallback
        
        Private DBConnect1OperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetConnectionOperationCompleted As System.Threading.SendOrPostCallback
        
        Private SaveSyncSettingsOperationCompleted As System.Threading.SendOrPostCallback
        
        Private CreateNewAccountOperationCompleted As System.Threading.SendOrPostCallback
        
        Private sendTransactionDetailsOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Becomes True once the caller, or the non-local branch of the constructor, has decided
        ''' the credentials setting. While it is False, moving Url from a local endpoint to a remote
        ''' one switches default credentials back off.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        ''' <summary>
        ''' Reads the endpoint from application settings and turns on default credentials only when
        ''' that endpoint counts as local under IsLocalFileSystemWebService.
        ''' </summary>
        Public Sub New()
            MyBase.New
            ' Assigning through Me.Url runs the shadowing setter below rather than writing the
            ' base property directly.
            Me.Url = Global.BQOWSWebService.My.MySettings.Default.BQOWSWebService_BQOHost2011WebServices_BQOHost2011WebServices
            ' Example: an endpoint whose host is localhost and whose port is 8080 takes this
            ' branch. The same host on port 80, or any other host, takes the Else branch.
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                Me.UseDefaultCredentials = true
                ' Must come after the line above. The shadowing UseDefaultCredentials setter has
                ' just set the flag to True, so it is cleared here to mark the choice as automatic
                ' and let a later Url change undo it.
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                ' For a non-local endpoint the flag is set at once, so later Url changes never
                ' alter the credentials setting.
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        ''' <summary>
        ''' Shadows the base Url so that changing endpoints can also reset credentials that were
        ''' turned on automatically.
        ''' </summary>
        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                ' All three conditions must hold: the current endpoint is local, credentials were
                ' turned on automatically, and the new endpoint is not local. Moving from
                ' localhost on port 8080 to a remote host therefore switches default credentials
                ' off. Moving between two local endpoints, or moving after the caller has set
                ' UseDefaultCredentials, leaves them as they are.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    ' Writes the base property directly so the explicit flag stays False; going
                    ' through the shadowing property would record the value as caller-chosen.
                    MyBase.UseDefaultCredentials = false
                End If
                ' The base value is updated in every case, and only after the credential check,
                ' because that check has to read the old endpoint.
                MyBase.Url = value
            End Set
        End Property
        
        ''' <summary>
        ''' Shadows the base property so that any assignment is remembered as explicit and is never
        ''' overridden by the Url setter.
        ''' </summary>
        Public Shadows Property UseDefaultCredentials() As Boolean
            Get
                Return MyBase.UseDefaultCredentials
            End Get
            Set
                MyBase.UseDefaultCredentials = value
                ' From here on the Url setter stops adjusting credentials, including when the
                ' assigned value is False.
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        ''' <summary>
        ''' Raised for each DBConnectAsync call that completes, fails or is cancelled, provided a
        ''' handler is attached at that moment. The other Completed events below work the same way
        ''' for their own operations.
        ''' </summary>
        Public Event DBConnectCompleted As DBConnectCompletedEventHandler
        
        Public Event DBConnect1Completed As DBConnect1CompletedEventHandler
        
        Public Event GetConnectionCompleted As GetConnectionCompletedEventHandler
        
        Public Event SaveSyncSettingsCompleted As SaveSyncSettingsCompletedEventHandler
        
        Public Event CreateNewAccountCompleted As CreateNewAccountCompletedEventHandler
        
        Public Event sendTransactionDetailsCompleted As sendTransactionDetailsCompletedEventHandler
        
        ''' <summary>
        ''' The request element, response element and result element names come from this attribute
        ''' and the return-type attribute rather than from the method name. The XML exchanged
        ''' therefore carries those names.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://VelroVioOnlineHost/With userName and userPswd", RequestElementName:="With userName and userPswd", RequestNamespace:="http://VelroVioOnlineHost/", ResponseElementName:="With userName and userPswdResponse", ResponseNamespace:="http://VelroVioOnlineHost/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function DBConnect(ByVal userName As String, ByVal userPswd As String) As <System.Xml.Serialization.XmlElementAttribute("With userName and userPswdResult")> BQConnection
            ' Invoke looks up this method's SOAP settings by the name passed, sends the two
            ' strings in order and blocks until the reply arrives. Server faults and transport
            ' errors surface as exceptions from this call.
            Dim results() As Object = Me.Invoke("DBConnect", New Object() {userName, userPswd})
            ' Element 0 of the result array is the deserialized return value; the cast only
            ' changes its static type.
            Return CType(results(0),BQConnection)
        End Function
        
        ''' <summary>
        ''' Passes Nothing as the user state. The base class tracks pending calls by their state
        ''' object, so starting a second call with no state while the first is still running makes
        ''' it throw.
        ''' </summary>
        Public Overloads Sub DBConnectAsync(ByVal userName As String, ByVal userPswd As String)
            Me.DBConnectAsync(userName, userPswd, Nothing)
        End Sub
        
        ''' <summary>
        ''' userState identifies this particular call: it comes back in the event args and is the
        ''' key CancelAsync uses to cancel it.
        ''' </summary>
        Public Overloads Sub DBConnectAsync(ByVal userName As String, ByVal userPswd As String, ByVal userState As Object)
            ' Creates the callback on first use only; later calls reuse the same delegate
            ' instance.
            If (Me.DBConnectOperationCompleted Is Nothing) Then
                Me.DBConnectOperationCompleted = AddressOf Me.OnDBConnectOperationCompleted
            End If
            ' Returns at once while the request runs in the background. The completion callback is
            ' posted through the synchronization context captured when the call started, which in
            ' a forms application is the UI thread.
            Me.InvokeAsync("DBConnect", New Object() {userName, userPswd}, Me.DBConnectOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Receives the base class's InvokeCompletedEventArgs as a plain Object and repackages its
        ''' results, error, cancel flag and state into the typed args the event declares.
        ''' </summary>
        Private Sub OnDBConnectOperationCompleted(ByVal arg As Object)
            ' DBConnectCompletedEvent is the hidden backing field Visual Basic creates for the
            ' event. When no handler is attached it is Nothing, and the completion is dropped
            ' without notice.
            If (Not (Me.DBConnectCompletedEvent) Is Nothing) Then
                ' The cast cannot fail here because InvokeAsync always hands this callback an
                ' InvokeCompletedEventArgs.
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent DBConnectCompleted(Me, New DBConnectCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' MessageName gives this overload the distinct name DBConnect1. Invoke, InvokeAsync and
        ''' the DBConnect1 event all use that name to tell it apart from the two-argument DBConnect.
        ''' </summary>
        <System.Web.Services.WebMethodAttribute(MessageName:="DBConnect1"),  _
         System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://VelroVioOnlineHost/With userName, userPswd and checkUserType", RequestElementName:="With userName, userPswd and checkUserType", RequestNamespace:="http://VelroVioOnlineHost/", ResponseElementName:="With userName, userPswd and checkUserTypeResponse", ResponseNamespace:="http://VelroVioOnlineHost/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function DBConnect(ByVal userName As String, ByVal userPswd As String, ByVal checkUserType As Boolean) As <System.Xml.Serialization.XmlElementAttribute("With userName, userPswd and checkUserTypeResult")> BQConnection
            ' The Boolean is sent as the third value after the two strings; the array order must
            ' match the parameter order in the signature.
            Dim results() As Object = Me.Invoke("DBConnect1", New Object() {userName, userPswd, checkUserType})
            Return CType(results(0),BQConnection)
        End Function
        
        ''' <summary>
        ''' Starts the three-argument connect with no user state; the same limit on overlapping
        ''' stateless calls applies as for DBConnectAsync.
        ''' </summary>
        Public Overloads Sub DBConnect1Async(ByVal userName As String, ByVal userPswd As String, ByVal checkUserType As Boolean)
            Me.DBConnect1Async(userName, userPswd, checkUserType, Nothing)
        End Sub
        
        ''' <summary>
        ''' Same flow as DBConnectAsync, but with its own callback field, so completions of the two
        ''' connect variants raise different events.
        ''' </summary>
        Public Overloads Sub DBConnect1Async(ByVal userName As String, ByVal userPswd As String, ByVal checkUserType As Boolean, ByVal userState As Object)
            If (Me.DBConnect1OperationCompleted Is Nothing) Then
                Me.DBConnect1OperationCompleted = AddressOf Me.OnDBConnect1OperationCompleted
            End If
            Me.InvokeAsync("DBConnect1", New Object() {userName, userPswd, checkUserType}, Me.DBConnect1OperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Raises DBConnect1Completed, not DBConnectCompleted, so handlers must be attached to the
        ''' event that matches the overload that was started.
        ''' </summary>
        Private Sub OnDBConnect1OperationCompleted(ByVal arg As Object)
            If (Not (Me.DBConnect1CompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent DBConnect1Completed(Me, New DBConnect1CompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' No explicit element names are given here, so the method name GetConnection is used for
        ''' the request and response wrappers.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://VelroVioOnlineHost/GetConnection", RequestNamespace:="http://VelroVioOnlineHost/", ResponseNamespace:="http://VelroVioOnlineHost/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetConnection(ByVal dbFileName As String) As BQConnection
            ' Only the database file name is sent; the BQConnection returned is deserialized from
            ' whatever the reply contains.
            Dim results() As Object = Me.Invoke("GetConnection", New Object() {dbFileName})
            Return CType(results(0),BQConnection)
        End Function
        
        Public Overloads Sub GetConnectionAsync(ByVal dbFileName As String)
            Me.GetConnectionAsync(dbFileName, Nothing)
        End Sub
        
        ''' <summary>
        ''' Works like DBConnectAsync; the connection arrives later through GetConnectionCompleted.
        ''' </summary>
        Public Overloads Sub GetConnectionAsync(ByVal dbFileName As String, ByVal userState As Object)
            If (Me.GetConnectionOperationCompleted Is Nothing) Then
                Me.GetConnectionOperationCompleted = AddressOf Me.OnGetConnectionOperationCompleted
            End If
            Me.InvokeAsync("GetConnection", New Object() {dbFileName}, Me.GetConnectionOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetConnectionOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetConnectionCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetConnectionCompleted(Me, New GetConnectionCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' The BQConnection argument is serialized property by property into the request, followed
        ''' by the three strings.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://VelroVioOnlineHost/SaveSyncSettings", RequestNamespace:="http://VelroVioOnlineHost/", ResponseNamespace:="http://VelroVioOnlineHost/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function SaveSyncSettings(ByVal con As BQConnection, ByVal strStartTime As String, ByVal strEndTime As String, ByVal strIPAddress As String) As Boolean
            ' CType turns a Nothing element into False, so a missing result reads the same as a
            ' False reply.
            Dim results() As Object = Me.Invoke("SaveSyncSettings", New Object() {con, strStartTime, strEndTime, strIPAddress})
            Return CType(results(0),Boolean)
        End Function
        
        Public Overloads Sub SaveSyncSettingsAsync(ByVal con As BQConnection, ByVal strStartTime As String, ByVal strEndTime As String, ByVal strIPAddress As String)
            Me.SaveSyncSettingsAsync(con, strStartTime, strEndTime, strIPAddress, Nothing)
        End Sub
        
        ''' <summary>
        ''' Works like DBConnectAsync; the Boolean outcome is read later through
        ''' SaveSyncSettingsCompletedEventArgs.Result.
        ''' </summary>
        Public Overloads Sub SaveSyncSettingsAsync(ByVal con As BQConnection, ByVal strStartTime As String, ByVal strEndTime As String, ByVal strIPAddress As String, ByVal userState As Object)
            If (Me.SaveSyncSettingsOperationCompleted Is Nothing) Then
                Me.SaveSyncSettingsOperationCompleted = AddressOf Me.OnSaveSyncSettingsOperationCompleted
            End If
            Me.InvokeAsync("SaveSyncSettings", New Object() {con, strStartTime, strEndTime, strIPAddress}, Me.SaveSyncSettingsOperationCompleted, userState)
        End Sub
        
        Private Sub OnSaveSyncSettingsOperationCompleted(ByVal arg As Object)
            If (Not (Me.SaveSyncSettingsCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent SaveSyncSettingsCompleted(Me, New SaveSyncSettingsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' strActID is ByRef: its current value is sent to the server and then replaced by the
        ''' value the server sends back.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://VelroVioOnlineHost/CreateNewAccount", RequestNamespace:="http://VelroVioOnlineHost/", ResponseNamespace:="http://VelroVioOnlineHost/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function CreateNewAccount(ByVal strCRMID As String, ByVal strEmail As String, ByVal strFirstName As String, ByVal strlastName As String, ByVal strCompanyName As String, ByVal strPhone As String, ByVal strCountryName As String, ByVal strIndustryName As String, ByVal strAdminUserName As String, ByVal strAdminPassword As String, ByRef strActID As String) As String
            ' The ByRef value goes in last, in the same position as in the signature.
            Dim results() As Object = Me.Invoke("CreateNewAccount", New Object() {strCRMID, strEmail, strFirstName, strlastName, strCompanyName, strPhone, strCountryName, strIndustryName, strAdminUserName, strAdminPassword, strActID})
            ' Index 1 holds the ByRef value returned after the return value at index 0. Assigning
            ' it before returning is what updates the caller's variable.
            strActID = CType(results(1),String)
            Return CType(results(0),String)
        End Function
        
        ''' <summary>
        ''' In the async forms strActID is passed ByVal, so the caller's variable is not updated.
        ''' The returned value is read from CreateNewAccountCompletedEventArgs.strActID instead.
        ''' </summary>
        Public Overloads Sub CreateNewAccountAsync(ByVal strCRMID As String, ByVal strEmail As String, ByVal strFirstName As String, ByVal strlastName As String, ByVal strCompanyName As String, ByVal strPhone As String, ByVal strCountryName As String, ByVal strIndustryName As String, ByVal strAdminUserName As String, ByVal strAdminPassword As String, ByVal strActID As String)
            Me.CreateNewAccountAsync(strCRMID, strEmail, strFirstName, strlastName, strCompanyName, strPhone, strCountryName, strIndustryName, strAdminUserName, strAdminPassword, strActID, Nothing)
        End Sub
        
        Public Overloads Sub CreateNewAccountAsync(ByVal strCRMID As String, ByVal strEmail As String, ByVal strFirstName As String, ByVal strlastName As String, ByVal strCompanyName As String, ByVal strPhone As String, ByVal strCountryName As String, ByVal strIndustryName As String, ByVal strAdminUserName As String, ByVal strAdminPassword As String, ByVal strActID As String, ByVal userState As Object)
            If (Me.CreateNewAccountOperationCompleted Is Nothing) Then
                Me.CreateNewAccountOperationCompleted = AddressOf Me.OnCreateNewAccountOperationCompleted
            End If
            Me.InvokeAsync("CreateNewAccount", New Object() {strCRMID, strEmail, strFirstName, strlastName, strCompanyName, strPhone, strCountryName, strIndustryName, strAdminUserName, strAdminPassword, strActID}, Me.CreateNewAccountOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Hands the full result array to the typed args, which keeps both the return string and
        ''' the returned strActID available to handlers.
        ''' </summary>
        Private Sub OnCreateNewAccountOperationCompleted(ByVal arg As Object)
            If (Not (Me.CreateNewAccountCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent CreateNewAccountCompleted(Me, New CreateNewAccountCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' BillingAddress and CreditCard are string arrays, each serialized as a repeated element
        ''' list. NumofLicUser and sendEmail are sent as typed XML values rather than text.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://VelroVioOnlineHost/sendTransactionDetails", RequestNamespace:="http://VelroVioOnlineHost/", ResponseNamespace:="http://VelroVioOnlineHost/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function sendTransactionDetails(ByVal EmailID As String, ByVal CompanyName As String, ByVal ContactName As String, ByVal BillingAddress() As String, ByVal SameAsProfile As String, ByVal CreditCard() As String, ByVal TransactionDate As String, ByVal TransactionAmount As String, ByVal ProductCode As String, ByVal NumofLicUser As Integer, ByVal TransactionType As String, ByVal strAdminUserName As String, ByVal strAdminPassword As String, ByVal sendEmail As Boolean) As String
            ' Fourteen values are sent in signature order; changing the order here without
            ' changing the signature would send values under the wrong parameter names.
            Dim results() As Object = Me.Invoke("sendTransactionDetails", New Object() {EmailID, CompanyName, ContactName, BillingAddress, SameAsProfile, CreditCard, TransactionDate, TransactionAmount, ProductCode, NumofLicUser, TransactionType, strAdminUserName, strAdminPassword, sendEmail})
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub sendTransactionDetailsAsync(ByVal EmailID As String, ByVal CompanyName As String, ByVal ContactName As String, ByVal BillingAddress() As String, ByVal SameAsProfile As String, ByVal CreditCard() As String, ByVal TransactionDate As String, ByVal TransactionAmount As String, ByVal ProductCode As String, ByVal NumofLicUser As Integer, ByVal TransactionType As String, ByVal strAdminUserName As String, ByVal strAdminPassword As String, ByVal sendEmail As Boolean)
            Me.sendTransactionDetailsAsync(EmailID, CompanyName, ContactName, BillingAddress, SameAsProfile, CreditCard, TransactionDate, TransactionAmount, ProductCode, NumofLicUser, TransactionType, strAdminUserName, strAdminPassword, sendEmail, Nothing)
        End Sub
        
        ''' <summary>
        ''' Same async flow as the other operations; the reply string arrives through
        ''' sendTransactionDetailsCompleted.
        ''' </summary>
        Public Overloads Sub sendTransactionDetailsAsync(ByVal EmailID As String, ByVal CompanyName As String, ByVal ContactName As String, ByVal BillingAddress() As String, ByVal SameAsProfile As String, ByVal CreditCard() As String, ByVal TransactionDate As String, ByVal TransactionAmount As String, ByVal ProductCode As String, ByVal NumofLicUser As Integer, ByVal TransactionType As String, ByVal strAdminUserName As String, ByVal strAdminPassword As String, ByVal sendEmail As Boolean, ByVal userState As Object)
            If (Me.sendTransactionDetailsOperationCompleted Is Nothing) Then
                Me.sendTransactionDetailsOperationCompleted = AddressOf Me.OnsendTransactionDetailsOperationCompleted
            End If
            Me.InvokeAsync("sendTransactionDetails", New Object() {EmailID, CompanyName, ContactName, BillingAddress, SameAsProfile, CreditCard, TransactionDate, TransactionAmount, ProductCode, NumofLicUser, TransactionType, strAdminUserName, strAdminPassword, sendEmail}, Me.sendTransactionDetailsOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Raises the event only when a handler is attached, as in the other completion callbacks.
        ''' </summary>
        Private Sub OnsendTransactionDetailsOperationCompleted(ByVal arg As Object)
            If (Not (Me.sendTransactionDetailsCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent sendTransactionDetailsCompleted(Me, New sendTransactionDetailsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Cancels the pending async call that was started with this same userState. Its Completed
        ''' event then arrives with Cancelled set, and reading its Result throws.
        ''' </summary>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            MyBase.CancelAsync(userState)
        End Sub
        
        ''' <summary>
        ''' Decides whether an endpoint counts as local. The host must be localhost, compared
        ''' without regard to case, and the port must be 1024 or higher.
        ''' </summary>
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            ' Nothing and the empty-string instance return False before parsing. Any other text
            ' must be an absolute URI, or the Uri constructor throws.
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            Dim wsUri As System.Uri = New System.Uri(url)
            ' The host is compared as text. An endpoint on port 8080 named localHost or LOCALHOST
            ' returns True, while a numeric loopback address on the same port returns False;
            ' localhost on the default port 80 also returns False.
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            Return false
        End Function
    End Class
    
    ''' <summary>
    ''' XML-serializable record exchanged with the service. Each public property maps to an element
    ''' of the same name in the service namespace, and the class holds no validation or logic of its
    ''' own.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.5420"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://VelroVioOnlineHost/")>  _
    Public Class BQConnection
        
        ''' <summary>
        ''' The backing fields hold whatever the XML serializer or a caller assigns. The string
        ''' fields start as Nothing and hasMultipleDBField starts as False.
        ''' </summary>
        Private dBUserIDField As String
        
        Private dBPasswordField As String
        
        Private connectionStringField As String
        
        Private dbFileField As String
        
        Private serverField As String
        
        Private messageField As String
        
        Private companyNameField As String
        
        Private accountIDField As String
        
        Private hasMultipleDBField As Boolean
        
        Private epField As String
        
        ''' <summary>
        ''' Each property is a plain get/set over its field; XmlSerializer needs public read/write
        ''' properties like these to read and write the values.
        ''' </summary>
        Public Property DBUserID() As String
            Get
                Return Me.dBUserIDField
            End Get
            Set
                Me.dBUserIDField = value
            End Set
        End Property
        
        Public Property DBPassword() As String
            Get
                Return Me.dBPasswordField
            End Get
            Set
                Me.dBPasswordField = value
            End Set
        End Property
        
        Public Property ConnectionString() As String
            Get
                Return Me.connectionStringField
            End Get
            Set
                Me.connectionStringField = value
            End Set
        End Property
        
        Public Property DbFile() As String
            Get
                Return Me.dbFileField
            End Get
            Set
                Me.dbFileField = value
            End Set
        End Property
        
        Public Property Server() As String
            Get
                Return Me.serverField
            End Get
            Set
                Me.serverField = value
            End Set
        End Property
        
        Public Property Message() As String
            Get
                Return Me.messageField
            End Get
            Set
                Me.messageField = value
            End Set
        End Property
        
        Public Property CompanyName() As String
            Get
                Return Me.companyNameField
            End Get
            Set
                Me.companyNameField = value
            End Set
        End Property
        
        Public Property AccountID() As String
            Get
                Return Me.accountIDField
            End Get
            Set
                Me.accountIDField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Being a Boolean value type, this is always written to the XML, even when False, whereas
        ''' a string property left as Nothing is omitted.
        ''' </summary>
        Public Property HasMultipleDB() As Boolean
            Get
                Return Me.hasMultipleDBField
            End Get
            Set
                Me.hasMultipleDBField = value
            End Set
        End Property
        
        Public Property EP() As String
            Get
                Return Me.epField
            End Get
            Set
                Me.epField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Handler signature for DBConnectCompleted; sender is the client instance that raised the
    ''' event.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.5420")>  _
    Public Delegate Sub DBConnectCompletedEventHandler(ByVal sender As Object, ByVal e As DBConnectCompletedEventArgs)
    
    ''' <summary>
    ''' Typed wrapper for the completion of DBConnectAsync. It stores the raw result array alongside
    ''' the error, cancel flag and user state kept by the base class.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.5420"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class DBConnectCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Result array exactly as the call returned it; only index 0 is read here.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' Friend, so only code in this assembly, in practice the client's completion callback,
        ''' creates these args.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As BQConnection
            Get
                ' Throws before the cast when the call failed (the stored error wrapped in a
                ' TargetInvocationException) or was cancelled (InvalidOperationException).
                ' Handlers should therefore check Error or Cancelled before reading Result.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),BQConnection)
            End Get
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.5420"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class DBConnect1CompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' Applies the same failure and cancel checks as DBConnectCompletedEventArgs.Result, for
        ''' the three-argument connect.
        ''' </summary>
        Public ReadOnly Property Result() As BQConnection
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),BQConnection)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Handler signature for DBConnect1Completed, raised only by the three-argument async connect.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.5420")>  _
    Public Delegate Sub DBConnect1CompletedEventHandler(ByVal sender As Object, ByVal e As DBConnect1CompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.5420"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class GetConnectionCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' Throws on a failed or cancelled call, otherwise returns the connection deserialized for
        ''' the requested file.
        ''' </summary>
        Public ReadOnly Property Result() As BQConnection
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),BQConnection)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Handler signature for GetConnectionCompleted.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.5420")>  _
    Public Delegate Sub GetConnectionCompletedEventHandler(ByVal sender As Object, ByVal e As GetConnectionCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.5420"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class SaveSyncSettingsCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' Throws on failure or cancellation first; otherwise CType turns a Nothing element into
        ''' False, as in the blocking SaveSyncSettings.
        ''' </summary>
        Public ReadOnly Property Result() As Boolean
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),Boolean)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Handler signature for SaveSyncSettingsCompleted.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.5420")>  _
    Public Delegate Sub SaveSyncSettingsCompletedEventHandler(ByVal sender As Object, ByVal e As SaveSyncSettingsCompletedEventArgs)
    
    ''' <summary>
    ''' Carries two values from the reply: the return string at index 0 and the returned strActID at
    ''' index 1.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.5420"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class CreateNewAccountCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As String
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),String)
            End Get
        End Property
        
        ''' <summary>
        ''' Async counterpart of the ByRef argument in the blocking call. Like Result, it throws if
        ''' the call failed or was cancelled.
        ''' </summary>
        Public ReadOnly Property strActID() As String
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(1),String)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Handler signature for CreateNewAccountCompleted.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.5420")>  _
    Public Delegate Sub CreateNewAccountCompletedEventHandler(ByVal sender As Object, ByVal e As CreateNewAccountCompletedEventArgs)
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.5420"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class sendTransactionDetailsCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' Applies the same failure and cancel checks as the other Result properties before
        ''' returning the reply string.
        ''' </summary>
        Public ReadOnly Property Result() As String
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Handler signature for sendTransactionDetailsCompleted; its lower-case name matches the
    ''' operation name used in Invoke.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.5420")>  _
    Public Delegate Sub sendTransactionDetailsCompletedEventHandler(ByVal sender As Object, ByVal e As sendTransactionDetailsCompletedEventArgs)
End Namespace
