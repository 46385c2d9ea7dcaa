' Calls four operations of a remote SOAP service: two school library updates, a login, and a
' statistics report for a date range. It also defines the data classes that the XML serializer
' fills from the replies. Each operation comes in three forms, and all of them pass the same
' positional argument array to the base SoapHttpClientProtocol: a blocking call, a Begin/End pair
' over IAsyncResult, and an Async method whose completion goes through a cached callback into a
' typed event. Url and UseDefaultCredentials share one flag, which decides whether a change of
' endpoint may switch default credentials off. Optional values carry a paired Specified flag, so
' an absent element can be told apart from a default value.
Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace ElvaRiaOnline
    
    ''' <summary>
    ''' The service class includes StatsReportEntry so the serializer knows the base type of both
    ''' report types it may receive.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.18408"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="BasicHttpBinding_IElvaRiaOnlineService", [Namespace]:="http://tempuri.org/"),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(StatsReportEntry))>  _
    Public Class ElvaRiaOnlineService
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' This field and the next three hold one completion callback per operation. Each stays
        ''' Nothing until its Async method first runs, which assigns it once and reuses it on every
        ''' later call.
        ''' </summary>
        Private UpdateVideoLibaryForSchoolOperationCompleted As System.Threading.SendOrPostCallback
        
        Private UpdateVideoLibaryForSchoolInFullOperationCompleted As System.Threading.SendOrPostCallback
        
        Private LoginOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetStatsReportOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' False only while default credentials are still the constructor's automatic choice for a
        ''' local endpoint. The constructor's non-local branch and the UseDefaultCredentials setter
        ''' both set it True, and once it is True the Url setter leaves credentials alone.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        ''' <summary>
        ''' Reads the endpoint from application settings. Only for a local endpoint are default
        ''' credentials switched on and the flag left False, so a later Url change may undo them.
        ''' For any other endpoint the flag starts True and the Url setter never touches
        ''' credentials.
        ''' </summary>
        Public Sub New()
            MyBase.New
            ' This assignment goes through the shadowing Url setter, so its credential check
            ' already runs here. The check compares the base Url's starting value with the
            ' settings value.
            Me.Url = My.MySettings.Default.HomeManager_ElvaRiaOnline_ElvaRiaOnlineService
            ' For example, a settings value pointing at localhost on port 8080 takes this branch.
            ' A remote host, or localhost on the default http port 80, takes the Else branch.
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                ' This goes through the shadowing property, whose setter sets the flag True as a
                ' side effect. The next line must therefore come after it to put the flag back to
                ' False; in the other order the Url setter could never switch credentials off.
                Me.UseDefaultCredentials = true
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                ' Marks credentials as settled, so no later Url assignment changes them, whatever
                ' the old and new hosts are.
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        ''' <summary>
        ''' Shadows rather than overrides the base Url. The credential check therefore runs only
        ''' when the object is used through this class's type; code holding a SoapHttpClientProtocol
        ''' reference sets the base property directly and skips the check.
        ''' </summary>
        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                ' Compares the old URL, before assignment, with the new one. Moving from a local
                ' URL to a non-local one switches default credentials off, so Windows credentials
                ' are not sent to the remote host. This applies only when the constructor enabled
                ' them and no caller has set UseDefaultCredentials since.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    ' Writes the base property, not the shadowing one, so the flag stays False.
                    ' Nothing turns credentials back on: moving from remote to local again fails
                    ' the first test, because the old URL is no longer local.
                    MyBase.UseDefaultCredentials = false
                End If
                ' Assigned only after the check, because the check reads the old URL from
                ' MyBase.Url.
                MyBase.Url = value
            End Set
        End Property
        
        ''' <summary>
        ''' Shadowed so that assignments made through this class can be recorded in the flag the Url
        ''' setter consults.
        ''' </summary>
        Public Shadows Property UseDefaultCredentials() As Boolean
            Get
                Return MyBase.UseDefaultCredentials
            End Get
            Set
                ' Writes the base property directly, so the value takes effect even if a later
                ' line here were to fail.
                MyBase.UseDefaultCredentials = value
                ' Any explicit assignment, even of the current value, stops the Url setter from
                ' changing credentials afterwards.
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        ''' <summary>
        ''' Each event is raised only by the matching On…OperationCompleted method, and so only for
        ''' calls started through an Async method. Begin/End calls report through their
        ''' AsyncCallback instead.
        ''' </summary>
        Public Event UpdateVideoLibaryForSchoolCompleted As UpdateVideoLibaryForSchoolCompletedEventHandler
        
        Public Event UpdateVideoLibaryForSchoolInFullCompleted As UpdateVideoLibaryForSchoolInFullCompletedEventHandler
        
        Public Event LoginCompleted As LoginCompletedEventHandler
        
        Public Event GetStatsReportCompleted As GetStatsReportCompletedEventHandler
        
        ''' <summary>
        ''' The action URI and namespaces must match the service contract, or the server will reject
        ''' or misroute the message. Wrapped literal style puts the arguments inside one element
        ''' named after the operation.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://online.videoservice.example/IElvaRiaOnlineService/UpdateVideoLibaryForSch"& _ 
            "ool", RequestNamespace:="http://online.videoservice.example", ResponseNamespace:="http://online.videoservice.example", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Sub UpdateVideoLibaryForSchool(ByVal customerId As String, <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> ByVal collectionAccount As String, ByRef UpdateVideoLibaryForSchoolResult As Boolean, <System.Xml.Serialization.XmlIgnoreAttribute()> ByRef UpdateVideoLibaryForSchoolResultSpecified As Boolean)
            ' Invoke finds the SOAP metadata by this method-name string, so the string must stay
            ' equal to the method's name. The array order must match the parameter order. The out
            ' values come back in declaration order: index 0 is the result and index 1 its
            ' Specified flag.
            Dim results() As Object = Me.Invoke("UpdateVideoLibaryForSchool", New Object() {customerId, collectionAccount})
            UpdateVideoLibaryForSchoolResult = CType(results(0),Boolean)
            ' When this is False the response carried no result element and the result is the
            ' default False, not an answer from the service.
            UpdateVideoLibaryForSchoolResultSpecified = CType(results(1),Boolean)
        End Sub
        
        ''' <summary>
        ''' Returns at once with the handle that EndUpdateVideoLibaryForSchool needs. The argument
        ''' array must keep the same order as in the blocking call.
        ''' </summary>
        Public Function BeginUpdateVideoLibaryForSchool(ByVal customerId As String, ByVal collectionAccount As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("UpdateVideoLibaryForSchool", New Object() {customerId, collectionAccount}, callback, asyncState)
        End Function
        
        Public Sub EndUpdateVideoLibaryForSchool(ByVal asyncResult As System.IAsyncResult, ByRef UpdateVideoLibaryForSchoolResult As Boolean, ByRef UpdateVideoLibaryForSchoolResultSpecified As Boolean)
            ' Blocks until the call ends and throws any fault or transport error here, not in the
            ' Begin method.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            UpdateVideoLibaryForSchoolResult = CType(results(0),Boolean)
            UpdateVideoLibaryForSchoolResultSpecified = CType(results(1),Boolean)
        End Sub
        
        ''' <summary>
        ''' Overload that passes Nothing as userState, so the completion event's UserState is
        ''' Nothing.
        ''' </summary>
        Public Overloads Sub UpdateVideoLibaryForSchoolAsync(ByVal customerId As String, ByVal collectionAccount As String)
            Me.UpdateVideoLibaryForSchoolAsync(customerId, collectionAccount, Nothing)
        End Sub
        
        Public Overloads Sub UpdateVideoLibaryForSchoolAsync(ByVal customerId As String, ByVal collectionAccount As String, ByVal userState As Object)
            ' The completion delegate is created once on first use and reused for every later call
            ' of this operation.
            If (Me.UpdateVideoLibaryForSchoolOperationCompleted Is Nothing) Then
                Me.UpdateVideoLibaryForSchoolOperationCompleted = AddressOf Me.OnUpdateVideoLibaryForSchoolOperationCompleted
            End If
            ' Completion runs on the synchronization context current when the call starts, so in
            ' Windows Forms the event fires on the UI thread if started there. CancelAsync cancels
            ' the pending call started with the same userState.
            Me.InvokeAsync("UpdateVideoLibaryForSchool", New Object() {customerId, collectionAccount}, Me.UpdateVideoLibaryForSchoolOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Receives the InvokeCompletedEventArgs built by the base class and repackages its
        ''' Results, Error, Cancelled and UserState into this operation's own event-args type.
        ''' </summary>
        Private Sub OnUpdateVideoLibaryForSchoolOperationCompleted(ByVal arg As Object)
            ' The event is raised only when a handler is attached; otherwise the outcome,
            ' including any error, is dropped.
            If (Not (Me.UpdateVideoLibaryForSchoolCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Results is handed over unchanged. The event args index into it only after
                ' checking for an error or cancellation, so a failed call's missing results are
                ' never read here.
                RaiseEvent UpdateVideoLibaryForSchoolCompleted(Me, New UpdateVideoLibaryForSchoolCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Same shape as UpdateVideoLibaryForSchool with the same parameter types. Only the action
        ''' string and the wrapper element name, both ending in InFull, tell the two operations
        ''' apart on the wire.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://online.videoservice.example/IElvaRiaOnlineService/UpdateVideoLibaryForSchool"& _ 
            "InFull", RequestNamespace:="http://online.videoservice.example", ResponseNamespace:="http://online.videoservice.example", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Sub UpdateVideoLibaryForSchoolInFull(ByVal customerId As String, <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> ByVal collectionAccount As String, ByRef UpdateVideoLibaryForSchoolInFullResult As Boolean, <System.Xml.Serialization.XmlIgnoreAttribute()> ByRef UpdateVideoLibaryForSchoolInFullResultSpecified As Boolean)
            ' If this string were the other update operation's method name, Invoke would use that
            ' method's metadata and send the other operation.
            Dim results() As Object = Me.Invoke("UpdateVideoLibaryForSchoolInFull", New Object() {customerId, collectionAccount})
            UpdateVideoLibaryForSchoolInFullResult = CType(results(0),Boolean)
            UpdateVideoLibaryForSchoolInFullResultSpecified = CType(results(1),Boolean)
        End Sub
        
        ''' <summary>
        ''' Returns the handle EndUpdateVideoLibaryForSchoolInFull needs; the arguments keep the
        ''' blocking call's order.
        ''' </summary>
        Public Function BeginUpdateVideoLibaryForSchoolInFull(ByVal customerId As String, ByVal collectionAccount As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("UpdateVideoLibaryForSchoolInFull", New Object() {customerId, collectionAccount}, callback, asyncState)
        End Function
        
        Public Sub EndUpdateVideoLibaryForSchoolInFull(ByVal asyncResult As System.IAsyncResult, ByRef UpdateVideoLibaryForSchoolInFullResult As Boolean, ByRef UpdateVideoLibaryForSchoolInFullResultSpecified As Boolean)
            ' Throws any call error here. The out layout is as in the blocking form: result at
            ' index 0 and its Specified flag at index 1.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            UpdateVideoLibaryForSchoolInFullResult = CType(results(0),Boolean)
            UpdateVideoLibaryForSchoolInFullResultSpecified = CType(results(1),Boolean)
        End Sub
        
        ''' <summary>
        ''' Passes Nothing as userState, so the event's UserState is Nothing.
        ''' </summary>
        Public Overloads Sub UpdateVideoLibaryForSchoolInFullAsync(ByVal customerId As String, ByVal collectionAccount As String)
            Me.UpdateVideoLibaryForSchoolInFullAsync(customerId, collectionAccount, Nothing)
        End Sub
        
        Public Overloads Sub UpdateVideoLibaryForSchoolInFullAsync(ByVal customerId As String, ByVal collectionAccount As String, ByVal userState As Object)
            If (Me.UpdateVideoLibaryForSchoolInFullOperationCompleted Is Nothing) Then
                ' This operation has its own cached callback, so completions of the two update
                ' operations raise separate events and never each other's.
                Me.UpdateVideoLibaryForSchoolInFullOperationCompleted = AddressOf Me.OnUpdateVideoLibaryForSchoolInFullOperationCompleted
            End If
            Me.InvokeAsync("UpdateVideoLibaryForSchoolInFull", New Object() {customerId, collectionAccount}, Me.UpdateVideoLibaryForSchoolInFullOperationCompleted, userState)
        End Sub
        
        Private Sub OnUpdateVideoLibaryForSchoolInFullOperationCompleted(ByVal arg As Object)
            ' With no handler attached, the outcome and any error of this call are dropped.
            If (Not (Me.UpdateVideoLibaryForSchoolInFullCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent UpdateVideoLibaryForSchoolInFullCompleted(Me, New UpdateVideoLibaryForSchoolInFullCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Both arguments are nullable elements, so Nothing goes out as an explicit nil element
        ''' rather than being left out.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://online.videoservice.example/IElvaRiaOnlineService/Login", RequestNamespace:="http://online.videoservice.example", ResponseNamespace:="http://online.videoservice.example", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function Login(<System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> ByVal username As String, <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> ByVal password As String) As <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> LoginResult
            ' Invoke maps by position, so username must stay at index 0 and password at index 1.
            Dim results() As Object = Me.Invoke("Login", New Object() {username, password})
            ' Returns Nothing when the response element is nil. A non-Nothing result still needs
            ' SuccessSpecified checked before Success is read as the service's answer.
            Return CType(results(0),LoginResult)
        End Function
        
        Public Function BeginLogin(ByVal username As String, ByVal password As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Starts Login without blocking; EndLogin collects the LoginResult.
            Return Me.BeginInvoke("Login", New Object() {username, password}, callback, asyncState)
        End Function
        
        Public Function EndLogin(ByVal asyncResult As System.IAsyncResult) As LoginResult
            ' Blocks until Login ends and throws any call error here; otherwise index 0 holds the
            ' reply, possibly Nothing.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),LoginResult)
        End Function
        
        Public Overloads Sub LoginAsync(ByVal username As String, ByVal password As String)
            ' Passes Nothing as userState, so LoginCompleted reports a Nothing UserState.
            Me.LoginAsync(username, password, Nothing)
        End Sub
        
        Public Overloads Sub LoginAsync(ByVal username As String, ByVal password As String, ByVal userState As Object)
            If (Me.LoginOperationCompleted Is Nothing) Then
                ' Created once and reused for every later LoginAsync call.
                Me.LoginOperationCompleted = AddressOf Me.OnLoginOperationCompleted
            End If
            Me.InvokeAsync("Login", New Object() {username, password}, Me.LoginOperationCompleted, userState)
        End Sub
        
        Private Sub OnLoginOperationCompleted(ByVal arg As Object)
            ' Without a LoginCompleted handler, the reply and any error are dropped.
            If (Not (Me.LoginCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent LoginCompleted(Me, New LoginCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' The Specified parameters are XmlIgnore, so they are not sent as elements; they tell the
        ''' serializer whether to write each date at all. With fromSpecified False, the from element
        ''' is left out even though from still holds a Date.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://online.videoservice.example/IElvaRiaOnlineService/GetStatsReport", RequestNamespace:="http://online.videoservice.example", ResponseNamespace:="http://online.videoservice.example", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetStatsReport(ByVal from As Date, <System.Xml.Serialization.XmlIgnoreAttribute()> ByVal fromSpecified As Boolean, ByVal [to] As Date, <System.Xml.Serialization.XmlIgnoreAttribute()> ByVal toSpecified As Boolean) As <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)> StatsReport
            ' The Specified flags sit in the array beside their dates because Invoke maps values
            ' to parameters by position.
            Dim results() As Object = Me.Invoke("GetStatsReport", New Object() {from, fromSpecified, [to], toSpecified})
            ' The result is nullable, so a nil response yields Nothing; callers must check before
            ' reading totals or items.
            Return CType(results(0),StatsReport)
        End Function
        
        ''' <summary>
        ''' Same four positional values as the blocking call, followed by the callback and state.
        ''' </summary>
        Public Function BeginGetStatsReport(ByVal from As Date, ByVal fromSpecified As Boolean, ByVal [to] As Date, ByVal toSpecified As Boolean, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("GetStatsReport", New Object() {from, fromSpecified, [to], toSpecified}, callback, asyncState)
        End Function
        
        Public Function EndGetStatsReport(ByVal asyncResult As System.IAsyncResult) As StatsReport
            ' Blocks until the report arrives and throws any call error; index 0 may be Nothing
            ' for a nil reply.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),StatsReport)
        End Function
        
        Public Overloads Sub GetStatsReportAsync(ByVal from As Date, ByVal fromSpecified As Boolean, ByVal [to] As Date, ByVal toSpecified As Boolean)
            ' Passes Nothing as userState; the Specified flags still decide which dates are sent.
            Me.GetStatsReportAsync(from, fromSpecified, [to], toSpecified, Nothing)
        End Sub
        
        Public Overloads Sub GetStatsReportAsync(ByVal from As Date, ByVal fromSpecified As Boolean, ByVal [to] As Date, ByVal toSpecified As Boolean, ByVal userState As Object)
            If (Me.GetStatsReportOperationCompleted Is Nothing) Then
                ' Created once and reused for every later GetStatsReportAsync call.
                Me.GetStatsReportOperationCompleted = AddressOf Me.OnGetStatsReportOperationCompleted
            End If
            ' Same positional array as the blocking call, so the from and to flags keep their
            ' places after their dates.
            Me.InvokeAsync("GetStatsReport", New Object() {from, fromSpecified, [to], toSpecified}, Me.GetStatsReportOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetStatsReportOperationCompleted(ByVal arg As Object)
            ' Without a GetStatsReportCompleted handler, the report and any error are dropped.
            If (Not (Me.GetStatsReportCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetStatsReportCompleted(Me, New GetStatsReportCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Public so callers can cancel a pending call by the userState passed to the matching
        ''' Async method.
        ''' </summary>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            ' A cancelled call completes with Cancelled True, and its event args then throw if a
            ' result accessor is read.
            MyBase.CancelAsync(userState)
        End Sub
        
        ''' <summary>
        ''' Treats an endpoint as local only when its host is localhost, compared ignoring case, and
        ''' its port is 1024 or above. A localhost URL on port 8080 gives True. Localhost with no
        ''' port gets the http default of 80 and gives False, as does any other host.
        ''' </summary>
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            ' A relative or malformed URL makes this constructor throw. The exception then leaves
            ' whichever Url setter or constructor called this method.
            Dim wsUri As System.Uri = New System.Uri(url)
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            Return false
        End Function
    End Class
    
    ''' <summary>
    ''' Reply from Login. Success is meaningful only when SuccessSpecified is True. Token may be
    ''' Nothing.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.0.30319.34234"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.datacontract.org/2004/07/ElvaRia.Web.Online.Pages")>  _
    Public Class LoginResult
        
        ''' <summary>
        ''' Backing fields filled by the XML serializer through the public properties; they start as
        ''' False, False and Nothing.
        ''' </summary>
        Private successField As Boolean
        
        Private successFieldSpecified As Boolean
        
        Private tokenField As String
        
        Public Property Success() As Boolean
            Get
                ' False both when the service sent False and when the element was absent;
                ' SuccessSpecified tells the two apart.
                Return Me.successField
            End Get
            Set
                Me.successField = value
            End Set
        End Property
        
        ''' <summary>
        ''' False means the response had no Success element, so Success holds the default False.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property SuccessSpecified() As Boolean
            Get
                Return Me.successFieldSpecified
            End Get
            Set
                Me.successFieldSpecified = value
            End Set
        End Property
        
        ''' <summary>
        ''' The element may arrive as explicit nil, which reads as Nothing, the same as an absent
        ''' element.
        ''' </summary>
        <System.Xml.Serialization.XmlElementAttribute(IsNullable:=true)>  _
        Public Property Token() As String
            Get
                Return Me.tokenField
            End Get
            Set
                Me.tokenField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Shared totals for the whole report and for each school. The two XmlInclude attributes let
    ''' the serializer read derived types tagged with xsi:type.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.0.30319.34234"),  _
     System.SerializableAttribute(),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(StatsReportItem)),  _
     System.Xml.Serialization.XmlIncludeAttribute(GetType(StatsReport)),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.datacontract.org/2004/07/ElvaRia.Web.Online.Pages")>  _
    Public Class StatsReportEntry
        
        ''' <summary>
        ''' Each count has a paired Specified field. On reading, the serializer sets the flag True
        ''' when the count element is present. On writing, it emits the count only when the flag is
        ''' True.
        ''' </summary>
        Private totalStudentCreatedField As Integer
        
        Private totalStudentCreatedFieldSpecified As Boolean
        
        Private totalTeacherCreatedField As Integer
        
        Private totalTeacherCreatedFieldSpecified As Boolean
        
        Private totalUserCreatedField As Integer
        
        Private totalUserCreatedFieldSpecified As Boolean
        
        Private totalVideosWatchedField As Integer
        
        Private totalVideosWatchedFieldSpecified As Boolean
        
        Private totalVideosWatchedByStudentField As Integer
        
        Private totalVideosWatchedByStudentFieldSpecified As Boolean
        
        Private totalVideosWatchedByTeacherField As Integer
        
        Private totalVideosWatchedByTeacherFieldSpecified As Boolean
        
        ''' <summary>
        ''' When building an instance to send, also set TotalStudentCreatedSpecified to True, or
        ''' this count is left out of the XML.
        ''' </summary>
        Public Property TotalStudentCreated() As Integer
            Get
                Return Me.totalStudentCreatedField
            End Get
            Set
                Me.totalStudentCreatedField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Each Specified flag tells an absent count, read as 0, apart from a real 0 sent by the
        ''' service.
        ''' </summary>
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property TotalStudentCreatedSpecified() As Boolean
            Get
                Return Me.totalStudentCreatedFieldSpecified
            End Get
            Set
                Me.totalStudentCreatedFieldSpecified = value
            End Set
        End Property
        
        ''' <summary>
        ''' Same Specified pairing as TotalStudentCreated: a 0 here is a real value only when
        ''' TotalTeacherCreatedSpecified is True.
        ''' </summary>
        Public Property TotalTeacherCreated() As Integer
            Get
                Return Me.totalTeacherCreatedField
            End Get
            Set
                Me.totalTeacherCreatedField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property TotalTeacherCreatedSpecified() As Boolean
            Get
                Return Me.totalTeacherCreatedFieldSpecified
            End Get
            Set
                Me.totalTeacherCreatedFieldSpecified = value
            End Set
        End Property
        
        ''' <summary>
        ''' This class stores TotalUserCreated on its own and never works it out from the student
        ''' and teacher counts.
        ''' </summary>
        Public Property TotalUserCreated() As Integer
            Get
                Return Me.totalUserCreatedField
            End Get
            Set
                Me.totalUserCreatedField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property TotalUserCreatedSpecified() As Boolean
            Get
                Return Me.totalUserCreatedFieldSpecified
            End Get
            Set
                Me.totalUserCreatedFieldSpecified = value
            End Set
        End Property
        
        ''' <summary>
        ''' This class does not relate this total to the per-student and per-teacher watch counts;
        ''' each of the three is read and stored on its own.
        ''' </summary>
        Public Property TotalVideosWatched() As Integer
            Get
                Return Me.totalVideosWatchedField
            End Get
            Set
                Me.totalVideosWatchedField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property TotalVideosWatchedSpecified() As Boolean
            Get
                Return Me.totalVideosWatchedFieldSpecified
            End Get
            Set
                Me.totalVideosWatchedFieldSpecified = value
            End Set
        End Property
        
        Public Property TotalVideosWatchedByStudent() As Integer
            Get
                Return Me.totalVideosWatchedByStudentField
            End Get
            Set
                Me.totalVideosWatchedByStudentField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property TotalVideosWatchedByStudentSpecified() As Boolean
            Get
                Return Me.totalVideosWatchedByStudentFieldSpecified
            End Get
            Set
                Me.totalVideosWatchedByStudentFieldSpecified = value
            End Set
        End Property
        
        ''' <summary>
        ''' Like the other counts, this reads 0 when absent; check
        ''' TotalVideosWatchedByTeacherSpecified before treating 0 as an answer.
        ''' </summary>
        Public Property TotalVideosWatchedByTeacher() As Integer
            Get
                Return Me.totalVideosWatchedByTeacherField
            End Get
            Set
                Me.totalVideosWatchedByTeacherField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property TotalVideosWatchedByTeacherSpecified() As Boolean
            Get
                Return Me.totalVideosWatchedByTeacherFieldSpecified
            End Get
            Set
                Me.totalVideosWatchedByTeacherFieldSpecified = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Per-school totals inside a StatsReport. SchoolCrmId is valid only when SchoolCrmIdSpecified
    ''' is True.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.0.30319.34234"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.datacontract.org/2004/07/ElvaRia.Web.Online.Pages")>  _
    Public Class StatsReportItem
        Inherits StatsReportEntry
        
        ''' <summary>
        ''' Adds only the school identifier and its flag to the six inherited counts and their
        ''' flags.
        ''' </summary>
        Private schoolCrmIdField As Integer
        
        Private schoolCrmIdFieldSpecified As Boolean
        
        ''' <summary>
        ''' Defaults to 0 when the element is absent, so SchoolCrmIdSpecified must be checked before
        ''' using this to look up a school.
        ''' </summary>
        Public Property SchoolCrmId() As Integer
            Get
                Return Me.schoolCrmIdField
            End Get
            Set
                Me.schoolCrmIdField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property SchoolCrmIdSpecified() As Boolean
            Get
                Return Me.schoolCrmIdFieldSpecified
            End Get
            Set
                Me.schoolCrmIdFieldSpecified = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Report for a date range. It carries overall totals inherited from StatsReportEntry, plus one
    ''' item per school.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.0.30319.34234"),  _
     System.SerializableAttribute(),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://schemas.datacontract.org/2004/07/ElvaRia.Web.Online.Pages")>  _
    Public Class StatsReport
        Inherits StatsReportEntry
        
        ''' <summary>
        ''' EndDate and StartDate follow the same Specified pairing as the counts.
        ''' </summary>
        Private endDateField As Date
        
        Private endDateFieldSpecified As Boolean
        
        ''' <summary>
        ''' Per-school entries; each element is a StatsReportItem whose counts have their own
        ''' Specified flags.
        ''' </summary>
        Private reportItemsField() As StatsReportItem
        
        Private startDateField As Date
        
        Private startDateFieldSpecified As Boolean
        
        Public Property EndDate() As Date
            Get
                ' Returns the Date default unless the service sent an end date; see
                ' EndDateSpecified.
                Return Me.endDateField
            End Get
            Set
                Me.endDateField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property EndDateSpecified() As Boolean
            Get
                Return Me.endDateFieldSpecified
            End Get
            Set
                Me.endDateFieldSpecified = value
            End Set
        End Property
        
        ''' <summary>
        ''' Nothing when the service sends nil or omits the array, so check before iterating.
        ''' </summary>
        <System.Xml.Serialization.XmlArrayAttribute(IsNullable:=true)>  _
        Public Property ReportItems() As StatsReportItem()
            Get
                Return Me.reportItemsField
            End Get
            Set
                Me.reportItemsField = value
            End Set
        End Property
        
        ''' <summary>
        ''' StartDate and EndDate hold Date defaults unless their Specified flags are True.
        ''' </summary>
        Public Property StartDate() As Date
            Get
                Return Me.startDateField
            End Get
            Set
                Me.startDateField = value
            End Set
        End Property
        
        <System.Xml.Serialization.XmlIgnoreAttribute()>  _
        Public Property StartDateSpecified() As Boolean
            Get
                Return Me.startDateFieldSpecified
            End Get
            Set
                Me.startDateFieldSpecified = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Each result accessor throws if the call failed or was cancelled. Check Error and Cancelled
    ''' first.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.18408"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class UpdateVideoLibaryForSchoolCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Raw out-value array from the base client, stored as received. Its indexes match the
        ''' blocking method's out parameters: 0 is the result and 1 its Specified flag.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' Friend, so only code in this assembly, such as the client's completion handler, can
        ''' create these args.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property UpdateVideoLibaryForSchoolResult() As Boolean
            Get
                ' Throws a TargetInvocationException wrapping Error, or an
                ' InvalidOperationException when cancelled. results may be Nothing in those cases,
                ' so this check must come before indexing.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),Boolean)
            End Get
        End Property
        
        Public ReadOnly Property UpdateVideoLibaryForSchoolResultSpecified() As Boolean
            Get
                Me.RaiseExceptionIfNecessary
                ' RaiseExceptionIfNecessary comes before indexing for the same reason as in the
                ' result accessor above.
                Return CType(Me.results(1),Boolean)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Event args for the InFull operation, built by its completion handler. Index 0 of results is
    ''' the update result and index 1 its Specified flag, and both accessors throw after an error or
    ''' cancellation.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.18408"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class UpdateVideoLibaryForSchoolInFullCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property UpdateVideoLibaryForSchoolInFullResult() As Boolean
            Get
                Me.RaiseExceptionIfNecessary
                ' Checked first because results may be Nothing when the call failed or was
                ' cancelled.
                Return CType(Me.results(0),Boolean)
            End Get
        End Property
        
        Public ReadOnly Property UpdateVideoLibaryForSchoolInFullResultSpecified() As Boolean
            Get
                Me.RaiseExceptionIfNecessary
                ' False means the reply carried no result, so the value read from the other
                ' accessor is only the default.
                Return CType(Me.results(1),Boolean)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Event args for LoginAsync. Results holds a single value at index 0, and the accessor throws
    ''' after an error or cancellation.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.18408"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class LoginCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' May be Nothing even after success when the service returned nil.
        ''' </summary>
        Public ReadOnly Property Result() As LoginResult
            Get
                Me.RaiseExceptionIfNecessary
                ' Reached only after the error and cancellation checks pass; the value is the same
                ' LoginResult the blocking Login would have returned.
                Return CType(Me.results(0),LoginResult)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Event args for GetStatsReportAsync. Results holds a single StatsReport at index 0, readable
    ''' only after a call that neither failed nor was cancelled.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.18408"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class GetStatsReportCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' May be Nothing even after success when the service returned nil.
        ''' </summary>
        Public ReadOnly Property Result() As StatsReport
            Get
                Me.RaiseExceptionIfNecessary
                ' Even a non-Nothing report may have a Nothing ReportItems array, so both need
                ' checking before iterating per-school totals.
                Return CType(Me.results(0),StatsReport)
            End Get
        End Property
    End Class
End Namespace
