' Wraps a three-operation SOAP service on top of SoapHttpClientProtocol, and each operation can be
' called blocking or through events. A blocking call passes its arguments in declared order to
' Invoke and casts the first returned object to String. An asynchronous call hands the same
' argument array to InvokeAsync with a per-operation callback that is created on first use and
' then reused. When the call finishes, that callback wraps the results, error, cancellation flag
' and user state in an operation-specific event-args object and raises the matching Completed
' event. The endpoint comes from application settings, and a private flag records whether default
' credentials were chosen by the caller or inferred from a localhost address.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization


''' <summary>
''' The binding name and namespace in the attribute, together with each method's SOAP action, set
''' the message shape the service receives. The shadowed Url and UseDefaultCredentials members keep
''' the credential choice consistent as the address changes.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.34209"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code"),  _
 System.Web.Services.WebServiceBindingAttribute(Name:="PostLiveResultsSoap", [Namespace]:="//NorneVia.com/WebServices")>  _
Public Class PostLiveResults
    Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
    
    ''' <summary>
    ''' Callback for InvokeAsync; it stays Nothing until the first asynchronous UploadEventResults
    ''' call and is then reused for every later one.
    ''' </summary>
    Private UploadEventResultsOperationCompleted As System.Threading.SendOrPostCallback
    
    Private CheckConnectionOperationCompleted As System.Threading.SendOrPostCallback
    
    Private PostResultsOperationCompleted As System.Threading.SendOrPostCallback
    
    ''' <summary>
    ''' True once the caller has assigned UseDefaultCredentials, or when the constructor's address
    ''' was not local. While it is False, moving Url from a local to a non-local address turns
    ''' default credentials back off.
    ''' </summary>
    Private useDefaultCredentialsSetExplicitly As Boolean
    
    Public Sub New()
        MyBase.New
        Me.Url = My.MySettings.Default.LiveScoreMonitor_NorneVia_UploadLiveScores_PostLiveResults
        If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
            Me.UseDefaultCredentials = true
            ' The shadowed UseDefaultCredentials setter just marked the choice as explicit, so the
            ' flag is reset to record it as inferred from the localhost address.
            Me.useDefaultCredentialsSetExplicitly = false
        Else
            ' A non-local starting address counts as an explicit choice, so later Url changes
            ' never touch credentials.
            Me.useDefaultCredentialsSetExplicitly = true
        End If
    End Sub
    
    Public Shadows Property Url() As String
        Get
            Return MyBase.Url
        End Get
        Set
            ' Credentials are cleared only when the old address was local, the choice was
            ' inferred, and the new address is not local. For example, moving from localhost port
            ' 8080 to another host clears them, but moving to localhost port 9000 keeps them.
            If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                        AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                        AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                ' Writing MyBase directly leaves the flag False, so the choice still counts as
                ' inferred.
                MyBase.UseDefaultCredentials = false
            End If
            MyBase.Url = value
        End Set
    End Property
    
    ''' <summary>
    ''' Any assignment, even of the current value, marks the credential choice as explicit, so later
    ''' Url changes no longer override it.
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
    ''' Raised when the matching asynchronous call ends, through the synchronization context
    ''' captured when InvokeAsync started. Handlers get the caller's userState to tell overlapping
    ''' calls apart.
    ''' </summary>
    Public Event UploadEventResultsCompleted As UploadEventResultsCompletedEventHandler
    
    Public Event CheckConnectionCompleted As CheckConnectionCompletedEventHandler
    
    Public Event PostResultsCompleted As PostResultsCompletedEventHandler
    
    ''' <summary>
    ''' The wrapped literal style makes each parameter name an element name in the request body. The
    ''' six values are sent in this order, and the reply string is results(0). A SOAP fault or
    ''' transport failure surfaces as an exception from Invoke.
    ''' </summary>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("//NorneVia.com/WebServices/UploadEventResults", RequestNamespace:="//NorneVia.com/WebServices", ResponseNamespace:="//NorneVia.com/WebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
    Public Function UploadEventResults(ByVal sMeetGUID As String, ByVal sEventGUID As String, ByVal sMeetName As String, ByVal sEventName As String, ByVal sPostedBy As String, ByVal sBaseXML As String) As String
        Dim results() As Object = Me.Invoke("UploadEventResults", New Object() {sMeetGUID, sEventGUID, sMeetName, sEventName, sPostedBy, sBaseXML})
        Return CType(results(0),String)
    End Function
    
    ''' <summary>
    ''' Passes Nothing as userState, which leaves handlers no token to tell this call apart from
    ''' others.
    ''' </summary>
    Public Overloads Sub UploadEventResultsAsync(ByVal sMeetGUID As String, ByVal sEventGUID As String, ByVal sMeetName As String, ByVal sEventName As String, ByVal sPostedBy As String, ByVal sBaseXML As String)
        Me.UploadEventResultsAsync(sMeetGUID, sEventGUID, sMeetName, sEventName, sPostedBy, sBaseXML, Nothing)
    End Sub
    
    Public Overloads Sub UploadEventResultsAsync(ByVal sMeetGUID As String, ByVal sEventGUID As String, ByVal sMeetName As String, ByVal sEventName As String, ByVal sPostedBy As String, ByVal sBaseXML As String, ByVal userState As Object)
        If (Me.UploadEventResultsOperationCompleted Is Nothing) Then
            Me.UploadEventResultsOperationCompleted = AddressOf Me.OnUploadEventResultsOperationCompleted
        End If
        ' The argument array must match the synchronous overload in count and order, because both
        ' map onto the same SOAP operation.
        Me.InvokeAsync("UploadEventResults", New Object() {sMeetGUID, sEventGUID, sMeetName, sEventName, sPostedBy, sBaseXML}, Me.UploadEventResultsOperationCompleted, userState)
    End Sub
    
    ''' <summary>
    ''' The cast holds because InvokeAsync hands its callback an InvokeCompletedEventArgs. With no
    ''' handler attached, the outcome is dropped, including any error.
    ''' </summary>
    Private Sub OnUploadEventResultsOperationCompleted(ByVal arg As Object)
        ' UploadEventResultsCompletedEvent is the backing delegate that Visual Basic creates for
        ' the event; it is Nothing when no handler is attached.
        If (Not (Me.UploadEventResultsCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent UploadEventResultsCompleted(Me, New UploadEventResultsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    ''' <summary>
    ''' Sends one string and returns the service's string reply; the shown code does not compare the
    ''' two.
    ''' </summary>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("//NorneVia.com/WebServices/CheckConnection", RequestNamespace:="//NorneVia.com/WebServices", ResponseNamespace:="//NorneVia.com/WebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
    Public Function CheckConnection(ByVal sValue As String) As String
        Dim results() As Object = Me.Invoke("CheckConnection", New Object() {sValue})
        Return CType(results(0),String)
    End Function
    
    Public Overloads Sub CheckConnectionAsync(ByVal sValue As String)
        Me.CheckConnectionAsync(sValue, Nothing)
    End Sub
    
    ''' <summary>
    ''' Same lazy-callback pattern as UploadEventResultsAsync, using a separate field so each
    ''' operation raises only its own event.
    ''' </summary>
    Public Overloads Sub CheckConnectionAsync(ByVal sValue As String, ByVal userState As Object)
        If (Me.CheckConnectionOperationCompleted Is Nothing) Then
            Me.CheckConnectionOperationCompleted = AddressOf Me.OnCheckConnectionOperationCompleted
        End If
        Me.InvokeAsync("CheckConnection", New Object() {sValue}, Me.CheckConnectionOperationCompleted, userState)
    End Sub
    
    ''' <summary>
    ''' Without a subscribed handler, the completion, and any error it carries, is ignored.
    ''' </summary>
    Private Sub OnCheckConnectionOperationCompleted(ByVal arg As Object)
        If (Not (Me.CheckConnectionCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent CheckConnectionCompleted(Me, New CheckConnectionCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    ''' <summary>
    ''' lCheck travels as a 64-bit integer in the request body, next to the XML text and identifier.
    ''' </summary>
    <System.Web.Services.Protocols.SoapDocumentMethodAttribute("//NorneVia.com/WebServices/PostResults", RequestNamespace:="//NorneVia.com/WebServices", ResponseNamespace:="//NorneVia.com/WebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
    Public Function PostResults(ByVal sBaseXML As String, ByVal sID As String, ByVal lCheck As Long) As String
        Dim results() As Object = Me.Invoke("PostResults", New Object() {sBaseXML, sID, lCheck})
        Return CType(results(0),String)
    End Function
    
    Public Overloads Sub PostResultsAsync(ByVal sBaseXML As String, ByVal sID As String, ByVal lCheck As Long)
        Me.PostResultsAsync(sBaseXML, sID, lCheck, Nothing)
    End Sub
    
    ''' <summary>
    ''' The userState given here is the value to pass to CancelAsync to cancel this particular call.
    ''' </summary>
    Public Overloads Sub PostResultsAsync(ByVal sBaseXML As String, ByVal sID As String, ByVal lCheck As Long, ByVal userState As Object)
        If (Me.PostResultsOperationCompleted Is Nothing) Then
            Me.PostResultsOperationCompleted = AddressOf Me.OnPostResultsOperationCompleted
        End If
        Me.InvokeAsync("PostResults", New Object() {sBaseXML, sID, lCheck}, Me.PostResultsOperationCompleted, userState)
    End Sub
    
    ''' <summary>
    ''' Converts the generic completion data into the typed PostResultsCompletedEventArgs expected
    ''' by handlers.
    ''' </summary>
    Private Sub OnPostResultsOperationCompleted(ByVal arg As Object)
        If (Not (Me.PostResultsCompletedEvent) Is Nothing) Then
            Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
            RaiseEvent PostResultsCompleted(Me, New PostResultsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
        End If
    End Sub
    
    ''' <summary>
    ''' Forwards to the base cancellation, which matches pending calls by the userState supplied
    ''' when they started. A cancelled call completes with Cancelled set to True.
    ''' </summary>
    Public Shadows Sub CancelAsync(ByVal userState As Object)
        MyBase.CancelAsync(userState)
    End Sub
    
    ''' <summary>
    ''' Checks only for a localhost host on port 1024 or higher. For example, localHost:8080 gives
    ''' True and localhost:80 gives False, while Nothing or an empty string returns False before any
    ''' Uri is built. A relative or malformed non-empty string makes the Uri constructor throw.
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

<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.34209"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code")>  _
Public Class UploadEventResultsCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs
    
    ''' <summary>
    ''' Raw results array from InvokeAsync; only element 0 is ever read.
    ''' </summary>
    Private results() As Object
    
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub
    
    ''' <summary>
    ''' RaiseExceptionIfNecessary throws before the array is touched. It wraps the call's error in a
    ''' TargetInvocationException, or throws InvalidOperationException if the call was cancelled, so
    ''' results(0) is read only after success.
    ''' </summary>
    Public ReadOnly Property Result() As String
        Get
            Me.RaiseExceptionIfNecessary
            Return CType(Me.results(0),String)
        End Get
    End Property
End Class

''' <summary>
''' Same shape as UploadEventResultsCompletedEventArgs, typed for CheckConnection so handlers read
''' its reply without casting.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.34209"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code")>  _
Public Class CheckConnectionCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs
    
    Private results() As Object
    
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub
    
    Public ReadOnly Property Result() As String
        Get
            ' A failed or cancelled check throws here, so handlers should test Error or Cancelled
            ' first.
            Me.RaiseExceptionIfNecessary
            Return CType(Me.results(0),String)
        End Get
    End Property
End Class

''' <summary>
''' Typed completion data for PostResults; the constructor is Friend, so only code in this assembly
''' creates instances.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.34209"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code")>  _
Public Class PostResultsCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs
    
    Private results() As Object
    
    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub
    
    Public ReadOnly Property Result() As String
        Get
            ' Reading Result on a failed call throws instead of returning Nothing.
            Me.RaiseExceptionIfNecessary
            Return CType(Me.results(0),String)
        End Get
    End Property
End Class

''' <summary>
''' Handler signature for UploadEventResultsCompleted; sender is the proxy that made the call.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.34209")>  _
Public Delegate Sub UploadEventResultsCompletedEventHandler(ByVal sender As Object, ByVal e As UploadEventResultsCompletedEventArgs)

''' <summary>
''' Handler signature for CheckConnectionCompleted; e.Result holds the service's reply string.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.34209")>  _
Public Delegate Sub CheckConnectionCompletedEventHandler(ByVal sender As Object, ByVal e As CheckConnectionCompletedEventArgs)

''' <summary>
''' Handler signature for PostResultsCompleted; e.UserState returns whatever was passed to
''' PostResultsAsync.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.0.30319.34209")>  _
Public Delegate Sub PostResultsCompletedEventHandler(ByVal sender As Object, ByVal e As PostResultsCompletedEventArgs)
