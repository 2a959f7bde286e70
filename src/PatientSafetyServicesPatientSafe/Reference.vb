' Calls a remote SOAP web service over HTTP and maps its XML replies onto plain .NET objects. The
' Service class offers five operations, each in a blocking form that returns the decoded reply and
' an Async form that returns at once and later raises a matching Completed event. Those event
' arguments keep the raw result array and unwrap its first element only when Result is read.
' NPIDataSearchResult, NPIData, User and Physician are the serializable shapes of the payloads.
' Service also records whether default credentials were switched on by itself for a local endpoint
' or chosen by the caller, so that moving from a local to a remote URL undoes only the automatic
' choice.
Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization


''' <summary>
''' Client proxy for the service. Each public operation packs its arguments into an object array and
''' hands it to the base protocol's Invoke or InvokeAsync, which builds the SOAP request named by
''' the method's SoapDocumentMethod attribute and decodes the reply. The XmlInclude of User lets the
''' serializer handle User-typed elements in messages for this binding.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1586.0"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Web.Services.WebServiceBindingAttribute(Name:="ServiceSoap", [Namespace]:="http://www.solrotia.com/"),  _
 System.Xml.Serialization.XmlIncludeAttribute(GetType(User))>  _
Public Class Service
    Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
    
    ''' <summary>
    ''' Callback handed to InvokeAsync for Reset calls. It is created on the first async call and
    ''' then reused, so every Reset completion passes through OnResetOperationCompleted.
    ''' </summary>
    Private ResetOperationCompleted As System.Threading.SendOrPostCallback
    
    ''' <summary>
    ''' Same lazily created, reused completion callback as the Reset one, here for ReportException.
    ''' </summary>
    Private ReportExceptionOperationCompleted As System.Threading.SendOrPostCallback
    
    ''' <summary>
    ''' Lazily created completion callback for GetNPIBySearchName, reused by every later async call.
    ''' </summary>
    Private GetNPIBySearchNameOperationCompleted As System.Threading.SendOrPostCallback
    
    ''' <summary>
    ''' Lazily created completion callback for UserByEmail, reused by every later async call.
    ''' </summary>
    Private UserByEmailOperationCompleted As System.Threading.SendOrPostCallback
    
    ''' <summary>
    ''' Lazily created completion callback for Authenticate, reused by every later async call.
    ''' </summary>
    Private AuthenticateOperationCompleted As System.Threading.SendOrPostCallback
    
    ''' <summary>
    ''' True once the caller has set UseDefaultCredentials through the shadowed property, or when
    ''' the constructor found a non-local URL. It is False only when the constructor switched
    ''' default credentials on by itself for a local URL. Nothing here sets it back to False, and
    ''' the Url setter reads it to decide whether that automatic choice may be undone.
    ''' </summary>
    Private useDefaultCredentialsSetExplicitly As Boolean
    
    ''' <summary>
    ''' Reads the endpoint from the application settings and picks the credential mode. For a URL
    ''' with host localhost and port 8080, the local check succeeds, so default credentials are
    ''' turned on and the choice is marked automatic. Any other URL leaves the base credential
    ''' setting untouched and marks it explicit, so later Url changes never alter credentials on
    ''' this instance.
    ''' </summary>
    Public Sub New()
        MyBase.New
        ' Assigned through the shadowed Url property rather than MyBase, so the setter's
        ' credential rule applies even to this first assignment.
        Me.Url = My.MySettings.Default.PatientSafety_Services_PatientSafety_Service
        If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
            ' The shadowed UseDefaultCredentials setter sets the explicit flag to True as a side
            ' effect. The next line must come after it to record that this choice was automatic.
            ' With the two lines swapped, the flag would end up True and the Url setter would keep
            ' default credentials when switching to a remote host.
            Me.UseDefaultCredentials = true
            Me.useDefaultCredentialsSetExplicitly = false
        Else
            ' A non-local starting endpoint counts as an explicit choice, whatever
            ' UseDefaultCredentials holds. Because of this, the Url setter will never clear
            ' credentials for this instance.
            Me.useDefaultCredentialsSetExplicitly = true
        End If
    End Sub
    
    ''' <summary>
    ''' Shadows the base Url so that a change of endpoint can withdraw credentials that were enabled
    ''' only for local use. Shadows hides rather than overrides, so code that holds this object as
    ''' the base protocol type calls the base property and skips this rule.
    ''' </summary>
    Public Shadows Property Url() As String
        Get
            Return MyBase.Url
        End Get
        Set
            ' All three conditions must hold: the current URL is local, default credentials were
            ' switched on automatically, and the new URL is not local. Example: the current host
            ' is localhost on port 1234, the flag is False, and the new host is a remote name, so
            ' credentials are switched off. If the new URL is localhost on port 5000, or if the
            ' flag is True, nothing changes.
            If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                        AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                        AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                ' Writes the base property directly so the explicit flag stays False. Going
                ' through Me.UseDefaultCredentials would mark the choice as the caller's.
                MyBase.UseDefaultCredentials = false
            End If
            ' The new URL is stored only after the check, because the check reads the old value
            ' from MyBase.Url.
            MyBase.Url = value
        End Set
    End Property
    
    ''' <summary>
    ''' Shadows the base property only to record that a choice was made. From then on, the Url
    ''' setter leaves credentials alone.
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
    ''' Raised when a ResetAsync call finishes. Its arguments carry only the error, the cancellation
    ''' state and the user state, because Reset returns nothing.
    ''' </summary>
    Public Event ResetCompleted As ResetCompletedEventHandler
    
    ''' <summary>
    ''' Raised when a ReportExceptionAsync call finishes; like ResetCompleted, it has no result
    ''' value.
    ''' </summary>
    Public Event ReportExceptionCompleted As ReportExceptionCompletedEventHandler
    
    ''' <summary>
    ''' Raised when a GetNPIBySearchNameAsync call finishes. Its arguments expose the decoded search
    ''' result through Result.
    ''' </summary>
    Public Event GetNPIBySearchNameCompleted As GetNPIBySearchNameCompletedEventHandler
    
    ''' <summary>
    ''' Raised when a UserByEmailAsync call finishes. Its arguments expose the decoded Physician
    ''' through Result.
    ''' </summary>
    Public Event UserByEmailCompleted As UserByEmailCompletedEventHandler
    
    ''' <summary>
    ''' Raised when an AuthenticateAsync call finishes. Its arguments expose the Boolean outcome
    ''' through Result.
    ''' </summary>
    Public Event AuthenticateCompleted As AuthenticateCompletedEventHandler
    
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.solrotia.com/Reset", RequestNamespace:="http://www.solrotia.com/", ResponseNamespace:="http://www.solrotia.com/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
    Public Sub Reset()
        ' New Object(-1) {} is a zero-length array, so the request body carries no parameters.
        ' Faults returned by the server surface as exceptions thrown from Invoke.
        Me.Invoke("Reset", New Object(-1) {})
    End Sub
    
    Public Overloads Sub ResetAsync()
        ' Passes Nothing as userState, so handlers cannot tell overlapping ResetAsync calls apart
        ' by their user state.
        Me.ResetAsync(Nothing)
    End Sub
    
    Public Overloads Sub ResetAsync(ByVal userState As Object)
        ' The callback delegate is built once and cached in its field. Later calls reuse the same
        ' instance instead of allocating a new one.
        If (Me.ResetOperationCompleted Is Nothing) Then
            Me.ResetOperationCompleted = AddressOf Me.OnResetOperationCompleted
        End If
        ' Returns immediately. When the request finishes, the base class invokes
        ' ResetOperationCompleted with an InvokeCompletedEventArgs that holds the outcome and this
        ' userState.
        Me.InvokeAsync("Reset", New Object(-1) {}, Me.ResetOperationCompleted, userState)
    End Sub
    
    ''' <summary>
    ''' Completion bridge. It does nothing when no handler is attached to ResetCompleted; otherwise
    ''' it converts the base class's arguments into the event's own argument type.
    ''' </summary>
    Private Sub OnResetOperationCompleted(ByVal arg As Object)
        ' ResetCompletedEvent is the hidden backing field Visual Basic creates for the
        ' ResetCompleted event. It is Nothing while no handler is attached.
        If (Not (Me.ResetCompletedEvent) Is Nothing) Then
            ' The cast holds because InvokeAsync passes its callback an InvokeCompletedEventArgs.
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            ' Results is dropped here because Reset has no return value. Error and Cancelled pass
            ' through unchanged, so handlers must check them themselves.
            RaiseEvent ResetCompleted(Me, New System.ComponentModel.AsyncCompletedEventArgs(invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.solrotia.com/ReportException", RequestNamespace:="http://www.solrotia.com/", ResponseNamespace:="http://www.solrotia.com/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
    Public Sub ReportException(ByVal exception_stacktrace As String, ByVal username As String, ByVal time As Date, ByVal computer_name As String, ByVal comments As String)
        ' The five values are sent in the order the parameters are declared. Wrapped literal style
        ' maps each array slot to the matching parameter by position, so this order must match the
        ' signature. time is a Date and is written as an XML date-time value.
        Me.Invoke("ReportException", New Object() {exception_stacktrace, username, time, computer_name, comments})
    End Sub
    
    Public Overloads Sub ReportExceptionAsync(ByVal exception_stacktrace As String, ByVal username As String, ByVal time As Date, ByVal computer_name As String, ByVal comments As String)
        ' Forwards with a Nothing user state, like the other single-call Async overloads.
        Me.ReportExceptionAsync(exception_stacktrace, username, time, computer_name, comments, Nothing)
    End Sub
    
    Public Overloads Sub ReportExceptionAsync(ByVal exception_stacktrace As String, ByVal username As String, ByVal time As Date, ByVal computer_name As String, ByVal comments As String, ByVal userState As Object)
        If (Me.ReportExceptionOperationCompleted Is Nothing) Then
            Me.ReportExceptionOperationCompleted = AddressOf Me.OnReportExceptionOperationCompleted
        End If
        ' The argument array mirrors the synchronous call exactly, so both forms send identical
        ' requests.
        Me.InvokeAsync("ReportException", New Object() {exception_stacktrace, username, time, computer_name, comments}, Me.ReportExceptionOperationCompleted, userState)
    End Sub
    
    Private Sub OnReportExceptionOperationCompleted(ByVal arg As Object)
        If (Not (Me.ReportExceptionCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            ' Same bridge as for Reset. ReportException has no return value, so only error,
            ' cancellation and user state reach the handler.
            RaiseEvent ReportExceptionCompleted(Me, New System.ComponentModel.AsyncCompletedEventArgs(invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.solrotia.com/GetNPIBySearchName", RequestNamespace:="http://www.solrotia.com/", ResponseNamespace:="http://www.solrotia.com/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
    Public Function GetNPIBySearchName(ByVal fname As String, ByVal lname As String, ByVal state_code As String, ByVal org_name As String, ByVal max_rows_returned As Integer) As NPIDataSearchResult
        ' No argument is checked on this side. Empty strings and any max_rows_returned value, zero
        ' or negative included, go to the server unchanged. Invoke returns one array element per
        ' returned value, and the decoded reply is element 0.
        Dim results() As Object = Me.Invoke("GetNPIBySearchName", New Object() {fname, lname, state_code, org_name, max_rows_returned})
        ' CType of a Nothing element gives Nothing rather than throwing, so an empty reply reaches
        ' the caller as Nothing.
        Return CType(results(0),NPIDataSearchResult)
    End Function
    
    Public Overloads Sub GetNPIBySearchNameAsync(ByVal fname As String, ByVal lname As String, ByVal state_code As String, ByVal org_name As String, ByVal max_rows_returned As Integer)
        Me.GetNPIBySearchNameAsync(fname, lname, state_code, org_name, max_rows_returned, Nothing)
    End Sub
    
    Public Overloads Sub GetNPIBySearchNameAsync(ByVal fname As String, ByVal lname As String, ByVal state_code As String, ByVal org_name As String, ByVal max_rows_returned As Integer, ByVal userState As Object)
        If (Me.GetNPIBySearchNameOperationCompleted Is Nothing) Then
            Me.GetNPIBySearchNameOperationCompleted = AddressOf Me.OnGetNPIBySearchNameOperationCompleted
        End If
        ' Sends the same five values in the same order as the synchronous GetNPIBySearchName.
        Me.InvokeAsync("GetNPIBySearchName", New Object() {fname, lname, state_code, org_name, max_rows_returned}, Me.GetNPIBySearchNameOperationCompleted, userState)
    End Sub
    
    Private Sub OnGetNPIBySearchNameOperationCompleted(ByVal arg As Object)
        If (Not (Me.GetNPIBySearchNameCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            ' Unlike Reset, this bridge forwards invokeArgs.Results, so the event arguments can
            ' unwrap the typed reply later.
            RaiseEvent GetNPIBySearchNameCompleted(Me, New GetNPIBySearchNameCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.solrotia.com/UserByEmail", RequestNamespace:="http://www.solrotia.com/", ResponseNamespace:="http://www.solrotia.com/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
    Public Function UserByEmail(ByVal email As String) As Physician
        ' Single-argument lookup. The reply element is decoded into Physician, which adds NPI to
        ' the User fields.
        Dim results() As Object = Me.Invoke("UserByEmail", New Object() {email})
        ' A Nothing reply element passes through as Nothing.
        Return CType(results(0),Physician)
    End Function
    
    Public Overloads Sub UserByEmailAsync(ByVal email As String)
        Me.UserByEmailAsync(email, Nothing)
    End Sub
    
    Public Overloads Sub UserByEmailAsync(ByVal email As String, ByVal userState As Object)
        If (Me.UserByEmailOperationCompleted Is Nothing) Then
            Me.UserByEmailOperationCompleted = AddressOf Me.OnUserByEmailOperationCompleted
        End If
        ' Sends the same single value as the synchronous UserByEmail.
        Me.InvokeAsync("UserByEmail", New Object() {email}, Me.UserByEmailOperationCompleted, userState)
    End Sub
    
    Private Sub OnUserByEmailOperationCompleted(ByVal arg As Object)
        If (Not (Me.UserByEmailCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            ' Passes the raw Results array on; the Physician is extracted only when the handler
            ' reads Result.
            RaiseEvent UserByEmailCompleted(Me, New UserByEmailCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://www.solrotia.com/Authenticate", RequestNamespace:="http://www.solrotia.com/", ResponseNamespace:="http://www.solrotia.com/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
    Public Function Authenticate(ByVal username As String, ByVal password As String, ByVal connectionCenterVersion As String) As Boolean
        ' The three strings are sent positionally in declared order and are not checked here.
        Dim results() As Object = Me.Invoke("Authenticate", New Object() {username, password, connectionCenterVersion})
        ' CType unboxes the decoded Boolean. If element 0 were Nothing, Visual Basic would convert
        ' it to False.
        Return CType(results(0),Boolean)
    End Function
    
    Public Overloads Sub AuthenticateAsync(ByVal username As String, ByVal password As String, ByVal connectionCenterVersion As String)
        Me.AuthenticateAsync(username, password, connectionCenterVersion, Nothing)
    End Sub
    
    Public Overloads Sub AuthenticateAsync(ByVal username As String, ByVal password As String, ByVal connectionCenterVersion As String, ByVal userState As Object)
        If (Me.AuthenticateOperationCompleted Is Nothing) Then
            Me.AuthenticateOperationCompleted = AddressOf Me.OnAuthenticateOperationCompleted
        End If
        ' Same argument order as the synchronous Authenticate.
        Me.InvokeAsync("Authenticate", New Object() {username, password, connectionCenterVersion}, Me.AuthenticateOperationCompleted, userState)
    End Sub
    
    Private Sub OnAuthenticateOperationCompleted(ByVal arg As Object)
        If (Not (Me.AuthenticateCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            ' Forwards the raw Results array; the Boolean is unboxed only when the handler reads
            ' Result.
            RaiseEvent AuthenticateCompleted(Me, New AuthenticateCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    ''' <summary>
    ''' Cancels the pending async call started with the same userState object. Its Completed event
    ''' then reports Cancelled as True, and reading Result on those arguments throws.
    ''' </summary>
    Public Shadows Sub CancelAsync(ByVal userState As Object)
        MyBase.CancelAsync(userState)
    End Sub
    
    ''' <summary>
    ''' Treats a URL as a local endpoint when its host is localhost, compared without regard to
    ''' case, and its port is 1024 or higher. Example: localhost on port 8080 gives True; localhost
    ''' on the default HTTP port 80 gives False, and so does any other host name on port 8080.
    ''' </summary>
    Private Function IsLocalFileSystemWebService(ByVal serviceUrl As String) As Boolean
        If ((serviceUrl Is Nothing)  _
                    OrElse (serviceUrl Is String.Empty)) Then
            ' Nothing is rejected here before it reaches the Uri constructor.
            Return false
        End If
        ' The Uri constructor throws UriFormatException for relative or malformed text. Both the
        ' old and the new URL reach this check from the Url setter, so both must be absolute.
        Dim wsUri As System.Uri = New System.Uri(serviceUrl)
        ' Uri.Port falls back to the scheme default when no port is written, 80 for http and 443
        ' for https, so a localhost URL without a port is not local here. The host must be the
        ' name localhost itself; a numeric loopback address does not match.
        If ((wsUri.Port >= 1024)  _
                    AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
            Return true
        End If
        Return false
    End Function
End Class

''' <summary>
''' Reply shape for the search. The serializer fills each public property from the child element of
''' the same name. The three members are independent: nothing here keeps ReturnedListCount equal to
''' the length of ReturnedList or no greater than TotalCount.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1586.0"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.solrotia.com/")>  _
Public Class NPIDataSearchResult
    
    ''' <summary>
    ''' Integer, so it reads 0 when the reply omits the element.
    ''' </summary>
    Private totalCountField As Integer
    
    Private returnedListCountField As Integer
    
    ''' <summary>
    ''' Left as Nothing when the reply has no list element, so callers must check before iterating.
    ''' </summary>
    Private returnedListField() As NPIData
    
    Public Property TotalCount() As Integer
        Get
            Return Me.totalCountField
        End Get
        Set
            Me.totalCountField = value
        End Set
    End Property
    
    Public Property ReturnedListCount() As Integer
        Get
            Return Me.returnedListCountField
        End Get
        Set
            Me.returnedListCountField = value
        End Set
    End Property
    
    Public Property ReturnedList() As NPIData()
        Get
            Return Me.returnedListField
        End Get
        Set
            Me.returnedListField = value
        End Set
    End Property
End Class

''' <summary>
''' One provider record from a search. Apart from the first two properties, every value, dates and
''' flag-like values included, is a String, so nothing is parsed or validated on receipt and the
''' text arrives as sent. PatientSafetyUserId and PatientSafetyRegisteredUser are value types and
''' read 0 and False when their elements are missing.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1586.0"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.solrotia.com/")>  _
Public Class NPIData
    
    Private patientSafetyUserIdField As Integer
    
    Private patientSafetyRegisteredUserField As Boolean
    
    Private patientSafetyEmailAddressField As String
    
    Private nPIField As String
    
    Private entityTypeCodeField As String
    
    Private replacementNPIField As String
    
    Private providerOrgNameField As String
    
    Private providerLastNameField As String
    
    Private providerFirstNameField As String
    
    Private providerMiddleNameField As String
    
    Private providerNamePrefixField As String
    
    Private providerNameSuffixField As String
    
    Private providerCredentialField As String
    
    Private providerOtherOrgNameField As String
    
    Private providerOtherOrgTypeCodeField As String
    
    Private providerOtherLastNameField As String
    
    Private providerOtherFirstNameField As String
    
    Private providerOtherMiddleNameField As String
    
    Private providerOtherNamePrefixField As String
    
    Private providerOtherNameSuffixField As String
    
    Private providerOtherCredentialField As String
    
    Private providerOtherLastNameTypeCodeField As String
    
    Private providerMailingAddress1Field As String
    
    Private providerMailingAddress2Field As String
    
    Private providerMailingCityField As String
    
    Private providerMailingStateField As String
    
    Private providerMailingPostalCodeField As String
    
    Private providerMailingCountryField As String
    
    Private providerMailingPhoneField As String
    
    Private providerMailingFaxField As String
    
    Private providerPracticeAddress1Field As String
    
    Private providerPracticeAddress2Field As String
    
    Private providerPracticeCityField As String
    
    Private providerPracticeStateField As String
    
    Private providerPracticePostalCodeField As String
    
    Private proivderPracticeCountryField As String
    
    Private providerPracticePhoneField As String
    
    Private providerPracticeFaxField As String
    
    Private providerEnumDateField As String
    
    Private lastUpdateDateField As String
    
    Private npiDeactivationReasonField As String
    
    Private npiDeactivationDateField As String
    
    Private npiReactivationDateField As String
    
    Private providerGenderField As String
    
    Private authOfficialLastNameField As String
    
    Private authOfficialFirstNameField As String
    
    Private authOfficialMiddleNameField As String
    
    Private authOfficialTitleField As String
    
    Private authOfficialPhoneField As String
    
    Private isSoleProprietorField As String
    
    Private isOrgSubpartField As String
    
    Private parentOrgLbnField As String
    
    Private parentOrgTinField As String
    
    Private authOfficialPrefixField As String
    
    Private authOfficialSuffixField As String
    
    Private authOfficialCredentialField As String
    
    ''' <summary>
    ''' Integer; 0 when absent from the reply.
    ''' </summary>
    Public Property PatientSafetyUserId() As Integer
        Get
            Return Me.patientSafetyUserIdField
        End Get
        Set
            Me.patientSafetyUserIdField = value
        End Set
    End Property
    
    ''' <summary>
    ''' Boolean; False when absent from the reply, which cannot be told apart from an explicit
    ''' false.
    ''' </summary>
    Public Property PatientSafetyRegisteredUser() As Boolean
        Get
            Return Me.patientSafetyRegisteredUserField
        End Get
        Set
            Me.patientSafetyRegisteredUserField = value
        End Set
    End Property
    
    Public Property PatientSafetyEmailAddress() As String
        Get
            Return Me.patientSafetyEmailAddressField
        End Get
        Set
            Me.patientSafetyEmailAddressField = value
        End Set
    End Property
    
    ''' <summary>
    ''' Text, not a number, so leading zeros and any formatting survive unchanged.
    ''' </summary>
    Public Property NPI() As String
        Get
            Return Me.nPIField
        End Get
        Set
            Me.nPIField = value
        End Set
    End Property
    
    Public Property EntityTypeCode() As String
        Get
            Return Me.entityTypeCodeField
        End Get
        Set
            Me.entityTypeCodeField = value
        End Set
    End Property
    
    Public Property ReplacementNPI() As String
        Get
            Return Me.replacementNPIField
        End Get
        Set
            Me.replacementNPIField = value
        End Set
    End Property
    
    Public Property ProviderOrgName() As String
        Get
            Return Me.providerOrgNameField
        End Get
        Set
            Me.providerOrgNameField = value
        End Set
    End Property
    
    Public Property ProviderLastName() As String
        Get
            Return Me.providerLastNameField
        End Get
        Set
            Me.providerLastNameField = value
        End Set
    End Property
    
    Public Property ProviderFirstName() As String
        Get
            Return Me.providerFirstNameField
        End Get
        Set
            Me.providerFirstNameField = value
        End Set
    End Property
    
    Public Property ProviderMiddleName() As String
        Get
            Return Me.providerMiddleNameField
        End Get
        Set
            Me.providerMiddleNameField = value
        End Set
    End Property
    
    Public Property ProviderNamePrefix() As String
        Get
            Return Me.providerNamePrefixField
        End Get
        Set
            Me.providerNamePrefixField = value
        End Set
    End Property
    
    Public Property ProviderNameSuffix() As String
        Get
            Return Me.providerNameSuffixField
        End Get
        Set
            Me.providerNameSuffixField = value
        End Set
    End Property
    
    Public Property ProviderCredential() As String
        Get
            Return Me.providerCredentialField
        End Get
        Set
            Me.providerCredentialField = value
        End Set
    End Property
    
    Public Property ProviderOtherOrgName() As String
        Get
            Return Me.providerOtherOrgNameField
        End Get
        Set
            Me.providerOtherOrgNameField = value
        End Set
    End Property
    
    Public Property ProviderOtherOrgTypeCode() As String
        Get
            Return Me.providerOtherOrgTypeCodeField
        End Get
        Set
            Me.providerOtherOrgTypeCodeField = value
        End Set
    End Property
    
    Public Property ProviderOtherLastName() As String
        Get
            Return Me.providerOtherLastNameField
        End Get
        Set
            Me.providerOtherLastNameField = value
        End Set
    End Property
    
    Public Property ProviderOtherFirstName() As String
        Get
            Return Me.providerOtherFirstNameField
        End Get
        Set
            Me.providerOtherFirstNameField = value
        End Set
    End Property
    
    Public Property ProviderOtherMiddleName() As String
        Get
            Return Me.providerOtherMiddleNameField
        End Get
        Set
            Me.providerOtherMiddleNameField = value
        End Set
    End Property
    
    Public Property ProviderOtherNamePrefix() As String
        Get
            Return Me.providerOtherNamePrefixField
        End Get
        Set
            Me.providerOtherNamePrefixField = value
        End Set
    End Property
    
    Public Property ProviderOtherNameSuffix() As String
        Get
            Return Me.providerOtherNameSuffixField
        End Get
        Set
            Me.providerOtherNameSuffixField = value
        End Set
    End Property
    
    Public Property ProviderOtherCredential() As String
        Get
            Return Me.providerOtherCredentialField
        End Get
        Set
            Me.providerOtherCredentialField = value
        End Set
    End Property
    
    Public Property ProviderOtherLastNameTypeCode() As String
        Get
            Return Me.providerOtherLastNameTypeCodeField
        End Get
        Set
            Me.providerOtherLastNameTypeCodeField = value
        End Set
    End Property
    
    Public Property ProviderMailingAddress1() As String
        Get
            Return Me.providerMailingAddress1Field
        End Get
        Set
            Me.providerMailingAddress1Field = value
        End Set
    End Property
    
    Public Property ProviderMailingAddress2() As String
        Get
            Return Me.providerMailingAddress2Field
        End Get
        Set
            Me.providerMailingAddress2Field = value
        End Set
    End Property
    
    Public Property ProviderMailingCity() As String
        Get
            Return Me.providerMailingCityField
        End Get
        Set
            Me.providerMailingCityField = value
        End Set
    End Property
    
    Public Property ProviderMailingState() As String
        Get
            Return Me.providerMailingStateField
        End Get
        Set
            Me.providerMailingStateField = value
        End Set
    End Property
    
    Public Property ProviderMailingPostalCode() As String
        Get
            Return Me.providerMailingPostalCodeField
        End Get
        Set
            Me.providerMailingPostalCodeField = value
        End Set
    End Property
    
    Public Property ProviderMailingCountry() As String
        Get
            Return Me.providerMailingCountryField
        End Get
        Set
            Me.providerMailingCountryField = value
        End Set
    End Property
    
    Public Property ProviderMailingPhone() As String
        Get
            Return Me.providerMailingPhoneField
        End Get
        Set
            Me.providerMailingPhoneField = value
        End Set
    End Property
    
    Public Property ProviderMailingFax() As String
        Get
            Return Me.providerMailingFaxField
        End Get
        Set
            Me.providerMailingFaxField = value
        End Set
    End Property
    
    Public Property ProviderPracticeAddress1() As String
        Get
            Return Me.providerPracticeAddress1Field
        End Get
        Set
            Me.providerPracticeAddress1Field = value
        End Set
    End Property
    
    Public Property ProviderPracticeAddress2() As String
        Get
            Return Me.providerPracticeAddress2Field
        End Get
        Set
            Me.providerPracticeAddress2Field = value
        End Set
    End Property
    
    Public Property ProviderPracticeCity() As String
        Get
            Return Me.providerPracticeCityField
        End Get
        Set
            Me.providerPracticeCityField = value
        End Set
    End Property
    
    Public Property ProviderPracticeState() As String
        Get
            Return Me.providerPracticeStateField
        End Get
        Set
            Me.providerPracticeStateField = value
        End Set
    End Property
    
    Public Property ProviderPracticePostalCode() As String
        Get
            Return Me.providerPracticePostalCodeField
        End Get
        Set
            Me.providerPracticePostalCodeField = value
        End Set
    End Property
    
    ''' <summary>
    ''' The property name, spelled as it stands, is also the XML element name the serializer
    ''' matches. Renaming it would leave this value Nothing on every read.
    ''' </summary>
    Public Property ProivderPracticeCountry() As String
        Get
            Return Me.proivderPracticeCountryField
        End Get
        Set
            Me.proivderPracticeCountryField = value
        End Set
    End Property
    
    Public Property ProviderPracticePhone() As String
        Get
            Return Me.providerPracticePhoneField
        End Get
        Set
            Me.providerPracticePhoneField = value
        End Set
    End Property
    
    Public Property ProviderPracticeFax() As String
        Get
            Return Me.providerPracticeFaxField
        End Get
        Set
            Me.providerPracticeFaxField = value
        End Set
    End Property
    
    ''' <summary>
    ''' Kept as text like every date in this class. Any conversion is left to the caller, who must
    ''' allow for Nothing or empty values.
    ''' </summary>
    Public Property ProviderEnumDate() As String
        Get
            Return Me.providerEnumDateField
        End Get
        Set
            Me.providerEnumDateField = value
        End Set
    End Property
    
    Public Property LastUpdateDate() As String
        Get
            Return Me.lastUpdateDateField
        End Get
        Set
            Me.lastUpdateDateField = value
        End Set
    End Property
    
    ''' <summary>
    ''' Free text; nothing here ties it to NpiDeactivationDate being set.
    ''' </summary>
    Public Property NpiDeactivationReason() As String
        Get
            Return Me.npiDeactivationReasonField
        End Get
        Set
            Me.npiDeactivationReasonField = value
        End Set
    End Property
    
    Public Property NpiDeactivationDate() As String
        Get
            Return Me.npiDeactivationDateField
        End Get
        Set
            Me.npiDeactivationDateField = value
        End Set
    End Property
    
    Public Property NpiReactivationDate() As String
        Get
            Return Me.npiReactivationDateField
        End Get
        Set
            Me.npiReactivationDateField = value
        End Set
    End Property
    
    Public Property ProviderGender() As String
        Get
            Return Me.providerGenderField
        End Get
        Set
            Me.providerGenderField = value
        End Set
    End Property
    
    Public Property AuthOfficialLastName() As String
        Get
            Return Me.authOfficialLastNameField
        End Get
        Set
            Me.authOfficialLastNameField = value
        End Set
    End Property
    
    Public Property AuthOfficialFirstName() As String
        Get
            Return Me.authOfficialFirstNameField
        End Get
        Set
            Me.authOfficialFirstNameField = value
        End Set
    End Property
    
    Public Property AuthOfficialMiddleName() As String
        Get
            Return Me.authOfficialMiddleNameField
        End Get
        Set
            Me.authOfficialMiddleNameField = value
        End Set
    End Property
    
    Public Property AuthOfficialTitle() As String
        Get
            Return Me.authOfficialTitleField
        End Get
        Set
            Me.authOfficialTitleField = value
        End Set
    End Property
    
    Public Property AuthOfficialPhone() As String
        Get
            Return Me.authOfficialPhoneField
        End Get
        Set
            Me.authOfficialPhoneField = value
        End Set
    End Property
    
    ''' <summary>
    ''' Held as a String rather than a Boolean, so whatever token the server sends is kept
    ''' unchanged.
    ''' </summary>
    Public Property IsSoleProprietor() As String
        Get
            Return Me.isSoleProprietorField
        End Get
        Set
            Me.isSoleProprietorField = value
        End Set
    End Property
    
    Public Property IsOrgSubpart() As String
        Get
            Return Me.isOrgSubpartField
        End Get
        Set
            Me.isOrgSubpartField = value
        End Set
    End Property
    
    Public Property ParentOrgLbn() As String
        Get
            Return Me.parentOrgLbnField
        End Get
        Set
            Me.parentOrgLbnField = value
        End Set
    End Property
    
    Public Property ParentOrgTin() As String
        Get
            Return Me.parentOrgTinField
        End Get
        Set
            Me.parentOrgTinField = value
        End Set
    End Property
    
    Public Property AuthOfficialPrefix() As String
        Get
            Return Me.authOfficialPrefixField
        End Get
        Set
            Me.authOfficialPrefixField = value
        End Set
    End Property
    
    Public Property AuthOfficialSuffix() As String
        Get
            Return Me.authOfficialSuffixField
        End Get
        Set
            Me.authOfficialSuffixField = value
        End Set
    End Property
    
    Public Property AuthOfficialCredential() As String
        Get
            Return Me.authOfficialCredentialField
        End Get
        Set
            Me.authOfficialCredentialField = value
        End Set
    End Property
End Class

''' <summary>
''' Base user record. The XmlInclude of Physician lets the serializer accept a Physician wherever a
''' User is declared, using the element's xsi:type attribute to choose the subtype.
''' </summary>
<System.Xml.Serialization.XmlIncludeAttribute(GetType(Physician)),  _
 System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1586.0"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.solrotia.com/")>  _
Public Class User
    
    ''' <summary>
    ''' Integer; 0 when the element is missing from the reply.
    ''' </summary>
    Private idUserField As Integer
    
    ''' <summary>
    ''' Boolean; False when the element is missing from the reply.
    ''' </summary>
    Private isRegisteredUserField As Boolean
    
    Private nameFirstField As String
    
    Private nameLastField As String
    
    Private phoneField As String
    
    Private emailField As String
    
    Private cityField As String
    
    Public Property IdUser() As Integer
        Get
            Return Me.idUserField
        End Get
        Set
            Me.idUserField = value
        End Set
    End Property
    
    Public Property IsRegisteredUser() As Boolean
        Get
            Return Me.isRegisteredUserField
        End Get
        Set
            Me.isRegisteredUserField = value
        End Set
    End Property
    
    Public Property NameFirst() As String
        Get
            Return Me.nameFirstField
        End Get
        Set
            Me.nameFirstField = value
        End Set
    End Property
    
    Public Property NameLast() As String
        Get
            Return Me.nameLastField
        End Get
        Set
            Me.nameLastField = value
        End Set
    End Property
    
    Public Property Phone() As String
        Get
            Return Me.phoneField
        End Get
        Set
            Me.phoneField = value
        End Set
    End Property
    
    Public Property Email() As String
        Get
            Return Me.emailField
        End Get
        Set
            Me.emailField = value
        End Set
    End Property
    
    Public Property City() As String
        Get
            Return Me.cityField
        End Get
        Set
            Me.cityField = value
        End Set
    End Property
End Class

''' <summary>
''' Adds NPI to User; the UserByEmail reply is decoded into this type.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.6.1586.0"),  _
 System.SerializableAttribute(),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://www.solrotia.com/")>  _
Public Class Physician
    Inherits User
    
    ''' <summary>
    ''' Independent of NPIData.NPI; the two classes share no members or base type.
    ''' </summary>
    Private nPIField As String
    
    Public Property NPI() As String
        Get
            Return Me.nPIField
        End Get
        Set
            Me.nPIField = value
        End Set
    End Property
End Class

''' <summary>
''' Handler type for ResetCompleted. It takes plain AsyncCompletedEventArgs because there is no
''' result.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1586.0")>  _
Public Delegate Sub ResetCompletedEventHandler(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)

''' <summary>
''' Handler type for ReportExceptionCompleted; like Reset, it takes plain AsyncCompletedEventArgs.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1586.0")>  _
Public Delegate Sub ReportExceptionCompletedEventHandler(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)

''' <summary>
''' Handler type for GetNPIBySearchNameCompleted, whose arguments carry the typed result.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1586.0")>  _
Public Delegate Sub GetNPIBySearchNameCompletedEventHandler(ByVal sender As Object, ByVal e As GetNPIBySearchNameCompletedEventArgs)

<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1586.0"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code")>  _
Partial Public Class GetNPIBySearchNameCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs
    
    ''' <summary>
    ''' Raw reply array taken from InvokeCompletedEventArgs.Results; only element 0 is ever read.
    ''' </summary>
    Private results() As Object
    
    ''' <summary>
    ''' Friend, so only code in this assembly, such as the Service completion bridge, builds these
    ''' arguments.
    ''' </summary>
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub
    
    Public ReadOnly Property Result() As NPIDataSearchResult
        Get
            ' RaiseExceptionIfNecessary throws when the call failed or was cancelled. A failure
            ' comes wrapped in a TargetInvocationException around the original error, and a
            ' cancellation raises an InvalidOperationException, so a partial value is never
            ' returned.
            Me.RaiseExceptionIfNecessary
            ' Each access re-reads element 0 of the stored array; nothing is cached.
            Return CType(Me.results(0),NPIDataSearchResult)
        End Get
    End Property
End Class

''' <summary>
''' Handler type for UserByEmailCompleted, whose arguments carry the Physician result.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1586.0")>  _
Public Delegate Sub UserByEmailCompletedEventHandler(ByVal sender As Object, ByVal e As UserByEmailCompletedEventArgs)

<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1586.0"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code")>  _
Partial Public Class UserByEmailCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs
    
    ''' <summary>
    ''' Raw reply array from the completed call; element 0 holds the decoded Physician.
    ''' </summary>
    Private results() As Object
    
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub
    
    Public ReadOnly Property Result() As Physician
        Get
            ' Throws for a failed or cancelled call before the array is touched.
            Me.RaiseExceptionIfNecessary
            Return CType(Me.results(0),Physician)
        End Get
    End Property
End Class

''' <summary>
''' Handler type for AuthenticateCompleted, whose arguments carry the Boolean result.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1586.0")>  _
Public Delegate Sub AuthenticateCompletedEventHandler(ByVal sender As Object, ByVal e As AuthenticateCompletedEventArgs)

<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1586.0"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code")>  _
Partial Public Class AuthenticateCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs
    
    ''' <summary>
    ''' Raw reply array from the completed call; element 0 holds the boxed Boolean.
    ''' </summary>
    Private results() As Object
    
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub
    
    Public ReadOnly Property Result() As Boolean
        Get
            ' Throws for a failed or cancelled call, so a False result always comes from a
            ' completed call.
            Me.RaiseExceptionIfNecessary
            ' A Nothing element converts to False here, the same as in the synchronous
            ' Authenticate.
            Return CType(Me.results(0),Boolean)
        End Get
    End Property
End Class
