' Client proxy for a SOAP RPC service in the urn:WSUSCALL namespace. It covers agent login, status
' and pauses, starting and hanging up calls, extension and queue status, CDR and URA queries,
' trunk listing and audio download. Each operation comes in two forms. The blocking form packs its
' arguments into an ordered Object array, passes it to the base class Invoke and casts the single
' "return" element to String. The Async forms go through InvokeAsync to a private callback that
' raises a matching Completed event. Every operation takes a token string first, and replies are
' handed back unparsed. The constructor takes the endpoint from application settings, and the Url
' and UseDefaultCredentials properties share a private flag so default credentials stay on only
' for a localhost endpoint the caller has not configured.
Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace gardevo

    ''' <summary>
    ''' WebServiceBinding names the binding WSUSCALLBinding in urn:WSUSCALL, and every operation's
    ''' SoapRpcMethod attribute uses that same namespace for request and response.
    ''' DebuggerStepThrough makes the debugger step over these members instead of into them.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.9149"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="WSUSCALLBinding", [Namespace]:="urn:WSUSCALL")>  _
    Public Class WSUSCALL
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol

        ''' <summary>
        ''' Each completion delegate field starts as Nothing and is filled the first time its
        ''' operation is started asynchronously, then reused for every later asynchronous call of
        ''' that operation. Nothing here only means that operation has not yet been started
        ''' asynchronously on this instance.
        ''' </summary>
        Private getAgentOperationCompleted As System.Threading.SendOrPostCallback

        Private startCallOperationCompleted As System.Threading.SendOrPostCallback

        Private cdrSearchOperationCompleted As System.Threading.SendOrPostCallback

        Private audioDownloadOperationCompleted As System.Threading.SendOrPostCallback

        Private agentLoginOperationCompleted As System.Threading.SendOrPostCallback

        Private agentStatusOperationCompleted As System.Threading.SendOrPostCallback

        Private agentLogoutOperationCompleted As System.Threading.SendOrPostCallback

        Private getPausesOperationCompleted As System.Threading.SendOrPostCallback

        Private startPauseOperationCompleted As System.Threading.SendOrPostCallback

        Private endPauseOperationCompleted As System.Threading.SendOrPostCallback

        Private hangupCallOperationCompleted As System.Threading.SendOrPostCallback

        Private monitExtenOperationCompleted As System.Threading.SendOrPostCallback

        Private getExtensOperationCompleted As System.Threading.SendOrPostCallback

        Private extenStatusOperationCompleted As System.Threading.SendOrPostCallback

        Private getQueueOperationCompleted As System.Threading.SendOrPostCallback

        Private queueStatusOperationCompleted As System.Threading.SendOrPostCallback

        Private cdrTariffOperationCompleted As System.Threading.SendOrPostCallback

        Private listTrunkOperationCompleted As System.Threading.SendOrPostCallback

        Private startCalluraOperationCompleted As System.Threading.SendOrPostCallback

        Private listURAOperationCompleted As System.Threading.SendOrPostCallback

        Private cdrURAOperationCompleted As System.Threading.SendOrPostCallback

        ''' <summary>
        ''' True once the caller assigns UseDefaultCredentials through this class, or when the
        ''' configured endpoint is not a localhost one. While it is False, the Url setter may switch
        ''' default credentials off by itself when the endpoint moves away from localhost. Only the
        ''' constructor ever sets it back to False.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean

        ''' <summary>
        ''' Reads the endpoint from the application settings and picks the starting credential mode
        ''' from it. A localhost URL on port 1024 or above turns default credentials on and leaves
        ''' them open to automatic change. Any other URL leaves the base default alone and marks the
        ''' choice as explicit.
        ''' </summary>
        Public Sub New()
            MyBase.New
            ' Assigned through the shadowed Url property below, so the value passes that setter's
            ' credential check before it is stored in the base class.
            Me.Url = My.MySettings.Default._Serviço_de_Coleta_gardevo_WSUSCALL
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                ' This goes through the shadowed UseDefaultCredentials setter, which sets the flag
                ' to True. The next line must follow it to put the flag back to False, or a later
                ' move to a remote URL would keep default credentials switched on.
                Me.UseDefaultCredentials = true
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                ' A non-local endpoint is treated as if the caller had chosen the credentials, so
                ' later Url changes never alter UseDefaultCredentials on this instance.
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub

        ''' <summary>
        ''' Shadows the base Url so that moving from a localhost endpoint to a remote one can drop
        ''' default credentials that were only turned on automatically. Code holding the object
        ''' through a base-class reference reaches the base Url directly and skips this check.
        ''' </summary>
        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                ' All three conditions must hold: the old URL is local, the credentials were not
                ' chosen by the caller, and the new URL is not local. Example: the instance is
                ' built with host localhost and port 8080 (credentials on, flag False), then Url
                ' is set to a remote host; credentials are switched off. Had the caller assigned
                ' UseDefaultCredentials first, the flag would be True and the value kept.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    ' Writes the base property directly. Going through Me.UseDefaultCredentials
                    ' would set the flag to True and block any later automatic change.
                    MyBase.UseDefaultCredentials = false
                End If
                ' Stored only after the check, because the check reads the previous value from
                ' MyBase.Url and compares it with the incoming one.
                MyBase.Url = value
            End Set
        End Property

        ''' <summary>
        ''' Any assignment through this property, even of the value already set, counts as an
        ''' explicit choice and turns off the Url setter's automatic switch for the rest of the
        ''' instance's life.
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
        ''' Each Completed event is raised only from its private On...OperationCompleted callback.
        ''' VB keeps the handlers of an event in a hidden field named after the event plus "Event",
        ''' and those callbacks test that field for Nothing before building any argument object.
        ''' </summary>
        Public Event getAgentCompleted As getAgentCompletedEventHandler

        Public Event startCallCompleted As startCallCompletedEventHandler

        Public Event cdrSearchCompleted As cdrSearchCompletedEventHandler

        Public Event audioDownloadCompleted As audioDownloadCompletedEventHandler

        Public Event agentLoginCompleted As agentLoginCompletedEventHandler

        Public Event agentStatusCompleted As agentStatusCompletedEventHandler

        Public Event agentLogoutCompleted As agentLogoutCompletedEventHandler

        Public Event getPausesCompleted As getPausesCompletedEventHandler

        Public Event startPauseCompleted As startPauseCompletedEventHandler

        Public Event endPauseCompleted As endPauseCompletedEventHandler

        Public Event hangupCallCompleted As hangupCallCompletedEventHandler

        Public Event monitExtenCompleted As monitExtenCompletedEventHandler

        Public Event getExtensCompleted As getExtensCompletedEventHandler

        Public Event extenStatusCompleted As extenStatusCompletedEventHandler

        Public Event getQueueCompleted As getQueueCompletedEventHandler

        Public Event queueStatusCompleted As queueStatusCompletedEventHandler

        Public Event cdrTariffCompleted As cdrTariffCompletedEventHandler

        Public Event listTrunkCompleted As listTrunkCompletedEventHandler

        Public Event startCalluraCompleted As startCalluraCompletedEventHandler

        Public Event listURACompleted As listURACompletedEventHandler

        Public Event cdrURACompleted As cdrURACompletedEventHandler

        ''' <summary>
        ''' The SOAPAction given here ends in getAgentWSUSCALL, while every other operation's ends
        ''' in its own operation name. The header sent for this call therefore differs from the name
        ''' getAgent passed to Invoke.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("urn:WSUSCALL#getAgentWSUSCALL", RequestNamespace:="urn:WSUSCALL", ResponseNamespace:="urn:WSUSCALL")>  _
        Public Function getAgent(ByVal token As String) As <System.Xml.Serialization.SoapElementAttribute("return")> String
            ' Invoke finds the SOAP metadata through the calling method's name and serializes the
            ' array, in order, as the RPC parameters. It blocks until the reply arrives and
            ' throws, rather than returning, on a SOAP fault or a transport failure.
            Dim results() As Object = Me.Invoke("getAgent", New Object() {token})
            ' The reply has one part named return, so results(0) holds it. CType raises
            ' InvalidCastException if that part was deserialized as something other than a String,
            ' and a Nothing value passes through as Nothing.
            Return CType(results(0),String)
        End Function

        ''' <summary>
        ''' The short overload passes Nothing as userState, so a handler cannot tell this call apart
        ''' by UserState from others started the same way, nor target it individually through
        ''' CancelAsync.
        ''' </summary>
        Public Overloads Sub getAgentAsync(ByVal token As String)
            Me.getAgentAsync(token, Nothing)
        End Sub

        Public Overloads Sub getAgentAsync(ByVal token As String, ByVal userState As Object)
            ' Lazy creation of the delegate. After the first asynchronous getAgent call, every
            ' later one reuses the same cached delegate.
            If (Me.getAgentOperationCompleted Is Nothing) Then
                Me.getAgentOperationCompleted = AddressOf Me.OngetAgentOperationCompleted
            End If
            ' InvokeAsync returns at once. When the request finishes, the base class calls the
            ' cached delegate through the synchronization context captured for this operation,
            ' passing an InvokeCompletedEventArgs. Faults and transport errors land in that
            ' object's Error property instead of being thrown to the caller.
            Me.InvokeAsync("getAgent", New Object() {token}, Me.getAgentOperationCompleted, userState)
        End Sub

        Private Sub OngetAgentOperationCompleted(ByVal arg As Object)
            ' When no handler is attached the hidden field is Nothing, and the finished result,
            ' including any error, is dropped without notice.
            If (Not (Me.getAgentCompletedEvent) Is Nothing) Then
                ' The base class hands an InvokeCompletedEventArgs to this callback. Its Results
                ' is the same Object array the blocking Invoke returns, and Error holds the
                ' exception Invoke would have thrown.
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The raw results array, error, cancel flag and userState are passed on unchanged.
                ' Nothing is unpacked here, so any reading of the string answer belongs to the
                ' event argument type.
                RaiseEvent getAgentCompleted(Me, New getAgentCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' Six parameters are sent in this order: token, tipo, origem, destino, categoria, idcti.
        ''' categoria is an Integer boxed into the array, so it is encoded as an integer rather than
        ''' text.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("urn:WSUSCALL#startCall", RequestNamespace:="urn:WSUSCALL", ResponseNamespace:="urn:WSUSCALL")>  _
        Public Function startCall(ByVal token As String, ByVal tipo As String, ByVal origem As String, ByVal destino As String, ByVal categoria As Integer, ByVal idcti As String) As <System.Xml.Serialization.SoapElementAttribute("return")> String
            ' The array's order is the wire order. Swapping origem and destino would still
            ' compile, because both are Strings, but the service would receive them in each
            ' other's places.
            Dim results() As Object = Me.Invoke("startCall", New Object() {token, tipo, origem, destino, categoria, idcti})
            Return CType(results(0),String)
        End Function

        Public Overloads Sub startCallAsync(ByVal token As String, ByVal tipo As String, ByVal origem As String, ByVal destino As String, ByVal categoria As Integer, ByVal idcti As String)
            Me.startCallAsync(token, tipo, origem, destino, categoria, idcti, Nothing)
        End Sub

        Public Overloads Sub startCallAsync(ByVal token As String, ByVal tipo As String, ByVal origem As String, ByVal destino As String, ByVal categoria As Integer, ByVal idcti As String, ByVal userState As Object)
            If (Me.startCallOperationCompleted Is Nothing) Then
                Me.startCallOperationCompleted = AddressOf Me.OnstartCallOperationCompleted
            End If
            ' Builds the same argument array as the blocking startCall. The two arrays must change
            ' together whenever a parameter is added or reordered.
            Me.InvokeAsync("startCall", New Object() {token, tipo, origem, destino, categoria, idcti}, Me.startCallOperationCompleted, userState)
        End Sub

        Private Sub OnstartCallOperationCompleted(ByVal arg As Object)
            ' Same dispatch as the other callbacks: skip when no handler is attached, otherwise
            ' wrap the InvokeCompletedEventArgs and raise startCallCompleted on the captured
            ' context.
            If (Not (Me.startCallCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent startCallCompleted(Me, New startCallCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' dataini and datafin are plain Strings sent exactly as given. This class does no date
        ''' formatting and no check that the start precedes the end, so the caller must supply
        ''' whatever form the service accepts.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("urn:WSUSCALL#cdrSearch", RequestNamespace:="urn:WSUSCALL", ResponseNamespace:="urn:WSUSCALL")>  _
        Public Function cdrSearch(ByVal token As String, ByVal dataini As String, ByVal datafin As String, ByVal origem As String, ByVal destino As String, ByVal idunico As String) As <System.Xml.Serialization.SoapElementAttribute("return")> String
            ' Six arguments, with idunico last, after origem and destino. Because all of them are
            ' Strings, only the order in this array decides which value the service takes as
            ' which.
            Dim results() As Object = Me.Invoke("cdrSearch", New Object() {token, dataini, datafin, origem, destino, idunico})
            Return CType(results(0),String)
        End Function

        Public Overloads Sub cdrSearchAsync(ByVal token As String, ByVal dataini As String, ByVal datafin As String, ByVal origem As String, ByVal destino As String, ByVal idunico As String)
            Me.cdrSearchAsync(token, dataini, datafin, origem, destino, idunico, Nothing)
        End Sub

        Public Overloads Sub cdrSearchAsync(ByVal token As String, ByVal dataini As String, ByVal datafin As String, ByVal origem As String, ByVal destino As String, ByVal idunico As String, ByVal userState As Object)
            If (Me.cdrSearchOperationCompleted Is Nothing) Then
                Me.cdrSearchOperationCompleted = AddressOf Me.OncdrSearchOperationCompleted
            End If
            ' The asynchronous form repeats the blocking call's six-argument array. The userState
            ' passed here comes back in the event arguments to match the reply to its request.
            Me.InvokeAsync("cdrSearch", New Object() {token, dataini, datafin, origem, destino, idunico}, Me.cdrSearchOperationCompleted, userState)
        End Sub

        Private Sub OncdrSearchOperationCompleted(ByVal arg As Object)
            If (Not (Me.cdrSearchCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent cdrSearchCompleted(Me, New cdrSearchCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' Declared to return String like every operation here. CType would fail if the reply's
        ''' return part were deserialized as any other type, such as a byte array.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("urn:WSUSCALL#audioDownload", RequestNamespace:="urn:WSUSCALL", ResponseNamespace:="urn:WSUSCALL")>  _
        Public Function audioDownload(ByVal token As String, ByVal idunico As String, ByVal formato As String) As <System.Xml.Serialization.SoapElementAttribute("return")> String
            ' token, idunico and formato are sent in that order as Strings, with no checks on this
            ' side.
            Dim results() As Object = Me.Invoke("audioDownload", New Object() {token, idunico, formato})
            Return CType(results(0),String)
        End Function

        Public Overloads Sub audioDownloadAsync(ByVal token As String, ByVal idunico As String, ByVal formato As String)
            Me.audioDownloadAsync(token, idunico, formato, Nothing)
        End Sub

        Public Overloads Sub audioDownloadAsync(ByVal token As String, ByVal idunico As String, ByVal formato As String, ByVal userState As Object)
            If (Me.audioDownloadOperationCompleted Is Nothing) Then
                Me.audioDownloadOperationCompleted = AddressOf Me.OnaudioDownloadOperationCompleted
            End If
            ' The asynchronous form carries the same three arguments, and its result arrives
            ' through audioDownloadCompleted rather than as a return value.
            Me.InvokeAsync("audioDownload", New Object() {token, idunico, formato}, Me.audioDownloadOperationCompleted, userState)
        End Sub

        Private Sub OnaudioDownloadOperationCompleted(ByVal arg As Object)
            If (Not (Me.audioDownloadCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent audioDownloadCompleted(Me, New audioDownloadCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' agente and filachave are Integers, while ramal and senhamd5 are Strings. All values are
        ''' passed through unchanged; no argument is transformed anywhere in this class.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("urn:WSUSCALL#agentLogin", RequestNamespace:="urn:WSUSCALL", ResponseNamespace:="urn:WSUSCALL")>  _
        Public Function agentLogin(ByVal token As String, ByVal agente As Integer, ByVal ramal As String, ByVal senhamd5 As String, ByVal filachave As Integer) As <System.Xml.Serialization.SoapElementAttribute("return")> String
            ' Five arguments go in signature order: token, agente, ramal, senhamd5, filachave.
            ' Reordering the two Integers would compile, but it would swap their meaning at the
            ' service.
            Dim results() As Object = Me.Invoke("agentLogin", New Object() {token, agente, ramal, senhamd5, filachave})
            Return CType(results(0),String)
        End Function

        Public Overloads Sub agentLoginAsync(ByVal token As String, ByVal agente As Integer, ByVal ramal As String, ByVal senhamd5 As String, ByVal filachave As Integer)
            Me.agentLoginAsync(token, agente, ramal, senhamd5, filachave, Nothing)
        End Sub

        Public Overloads Sub agentLoginAsync(ByVal token As String, ByVal agente As Integer, ByVal ramal As String, ByVal senhamd5 As String, ByVal filachave As Integer, ByVal userState As Object)
            If (Me.agentLoginOperationCompleted Is Nothing) Then
                Me.agentLoginOperationCompleted = AddressOf Me.OnagentLoginOperationCompleted
            End If
            ' Same five-argument array as the blocking agentLogin, sent with the cached completion
            ' delegate and the caller's userState.
            Me.InvokeAsync("agentLogin", New Object() {token, agente, ramal, senhamd5, filachave}, Me.agentLoginOperationCompleted, userState)
        End Sub

        Private Sub OnagentLoginOperationCompleted(ByVal arg As Object)
            ' A login completed asynchronously with no handler attached leaves the caller no way
            ' to learn its outcome, since the result is discarded at this check.
            If (Not (Me.agentLoginCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent agentLoginCompleted(Me, New agentLoginCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' Takes token and an Integer agente. agentLogout and endPause send arguments of exactly
        ''' the same shape, so the operation name alone decides which method the service runs.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("urn:WSUSCALL#agentStatus", RequestNamespace:="urn:WSUSCALL", ResponseNamespace:="urn:WSUSCALL")>  _
        Public Function agentStatus(ByVal token As String, ByVal agente As Integer) As <System.Xml.Serialization.SoapElementAttribute("return")> String
            ' The name "agentStatus" passed to Invoke must match this method's name for the
            ' attribute lookup; copying this line into another method without changing the string
            ' would break that match.
            Dim results() As Object = Me.Invoke("agentStatus", New Object() {token, agente})
            Return CType(results(0),String)
        End Function

        Public Overloads Sub agentStatusAsync(ByVal token As String, ByVal agente As Integer)
            Me.agentStatusAsync(token, agente, Nothing)
        End Sub

        Public Overloads Sub agentStatusAsync(ByVal token As String, ByVal agente As Integer, ByVal userState As Object)
            If (Me.agentStatusOperationCompleted Is Nothing) Then
                Me.agentStatusOperationCompleted = AddressOf Me.OnagentStatusOperationCompleted
            End If
            ' The asynchronous variant passes the operation name explicitly as well, and it is
            ' that string that selects the SOAP method.
            Me.InvokeAsync("agentStatus", New Object() {token, agente}, Me.agentStatusOperationCompleted, userState)
        End Sub

        Private Sub OnagentStatusOperationCompleted(ByVal arg As Object)
            If (Not (Me.agentStatusCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent agentStatusCompleted(Me, New agentStatusCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        <System.Web.Services.Protocols.SoapRpcMethodAttribute("urn:WSUSCALL#agentLogout", RequestNamespace:="urn:WSUSCALL", ResponseNamespace:="urn:WSUSCALL")>  _
        Public Function agentLogout(ByVal token As String, ByVal agente As Integer) As <System.Xml.Serialization.SoapElementAttribute("return")> String
            ' Same two-argument shape as agentStatus; only the operation name differs.
            Dim results() As Object = Me.Invoke("agentLogout", New Object() {token, agente})
            Return CType(results(0),String)
        End Function

        Public Overloads Sub agentLogoutAsync(ByVal token As String, ByVal agente As Integer)
            Me.agentLogoutAsync(token, agente, Nothing)
        End Sub

        Public Overloads Sub agentLogoutAsync(ByVal token As String, ByVal agente As Integer, ByVal userState As Object)
            If (Me.agentLogoutOperationCompleted Is Nothing) Then
                Me.agentLogoutOperationCompleted = AddressOf Me.OnagentLogoutOperationCompleted
            End If
            ' Sends the token and agente pair with the cached agentLogout delegate; the outcome
            ' reaches the caller only through agentLogoutCompleted.
            Me.InvokeAsync("agentLogout", New Object() {token, agente}, Me.agentLogoutOperationCompleted, userState)
        End Sub

        Private Sub OnagentLogoutOperationCompleted(ByVal arg As Object)
            If (Not (Me.agentLogoutCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent agentLogoutCompleted(Me, New agentLogoutCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' Takes only the token, like getAgent and listTrunk.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("urn:WSUSCALL#getPauses", RequestNamespace:="urn:WSUSCALL", ResponseNamespace:="urn:WSUSCALL")>  _
        Public Function getPauses(ByVal token As String) As <System.Xml.Serialization.SoapElementAttribute("return")> String
            ' A one-element array still has to be passed; the RPC message then carries the token
            ' as its single parameter.
            Dim results() As Object = Me.Invoke("getPauses", New Object() {token})
            Return CType(results(0),String)
        End Function

        Public Overloads Sub getPausesAsync(ByVal token As String)
            Me.getPausesAsync(token, Nothing)
        End Sub

        Public Overloads Sub getPausesAsync(ByVal token As String, ByVal userState As Object)
            If (Me.getPausesOperationCompleted Is Nothing) Then
                Me.getPausesOperationCompleted = AddressOf Me.OngetPausesOperationCompleted
            End If
            ' Asynchronous form with the same single-token array.
            Me.InvokeAsync("getPauses", New Object() {token}, Me.getPausesOperationCompleted, userState)
        End Sub

        Private Sub OngetPausesOperationCompleted(ByVal arg As Object)
            If (Not (Me.getPausesCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent getPausesCompleted(Me, New getPausesCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' Both agente and idpausa are Integers, so swapping them in the array compiles without
        ''' error.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("urn:WSUSCALL#startPause", RequestNamespace:="urn:WSUSCALL", ResponseNamespace:="urn:WSUSCALL")>  _
        Public Function startPause(ByVal token As String, ByVal agente As Integer, ByVal idpausa As Integer) As <System.Xml.Serialization.SoapElementAttribute("return")> String
            ' Three arguments in the order token, agente, idpausa.
            Dim results() As Object = Me.Invoke("startPause", New Object() {token, agente, idpausa})
            Return CType(results(0),String)
        End Function

        Public Overloads Sub startPauseAsync(ByVal token As String, ByVal agente As Integer, ByVal idpausa As Integer)
            Me.startPauseAsync(token, agente, idpausa, Nothing)
        End Sub

        Public Overloads Sub startPauseAsync(ByVal token As String, ByVal agente As Integer, ByVal idpausa As Integer, ByVal userState As Object)
            If (Me.startPauseOperationCompleted Is Nothing) Then
                Me.startPauseOperationCompleted = AddressOf Me.OnstartPauseOperationCompleted
            End If
            ' The same three-argument array is sent asynchronously with the caller's userState.
            Me.InvokeAsync("startPause", New Object() {token, agente, idpausa}, Me.startPauseOperationCompleted, userState)
        End Sub

        Private Sub OnstartPauseOperationCompleted(ByVal arg As Object)
            If (Not (Me.startPauseCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent startPauseCompleted(Me, New startPauseCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' Takes only token and agente; the pause to end is not named in the request.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("urn:WSUSCALL#endPause", RequestNamespace:="urn:WSUSCALL", ResponseNamespace:="urn:WSUSCALL")>  _
        Public Function endPause(ByVal token As String, ByVal agente As Integer) As <System.Xml.Serialization.SoapElementAttribute("return")> String
            Dim results() As Object = Me.Invoke("endPause", New Object() {token, agente})
            Return CType(results(0),String)
        End Function

        Public Overloads Sub endPauseAsync(ByVal token As String, ByVal agente As Integer)
            Me.endPauseAsync(token, agente, Nothing)
        End Sub

        Public Overloads Sub endPauseAsync(ByVal token As String, ByVal agente As Integer, ByVal userState As Object)
            If (Me.endPauseOperationCompleted Is Nothing) Then
                Me.endPauseOperationCompleted = AddressOf Me.OnendPauseOperationCompleted
            End If
            ' Asynchronous form with the same token and agente pair, sent with the cached endPause
            ' delegate.
            Me.InvokeAsync("endPause", New Object() {token, agente}, Me.endPauseOperationCompleted, userState)
        End Sub

        Private Sub OnendPauseOperationCompleted(ByVal arg As Object)
            If (Not (Me.endPauseCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent endPauseCompleted(Me, New endPauseCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' Here agente is a String, whereas agentStatus, agentLogout, startPause and endPause send
        ''' it as an Integer. The XML type sent for agente therefore differs between these
        ''' operations.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("urn:WSUSCALL#hangupCall", RequestNamespace:="urn:WSUSCALL", ResponseNamespace:="urn:WSUSCALL")>  _
        Public Function hangupCall(ByVal token As String, ByVal ramal As String, ByVal agente As String) As <System.Xml.Serialization.SoapElementAttribute("return")> String
            ' Order is token, ramal, agente. Both of the last two are Strings, so only this array
            ' fixes which value the service reads as which.
            Dim results() As Object = Me.Invoke("hangupCall", New Object() {token, ramal, agente})
            Return CType(results(0),String)
        End Function

        Public Overloads Sub hangupCallAsync(ByVal token As String, ByVal ramal As String, ByVal agente As String)
            Me.hangupCallAsync(token, ramal, agente, Nothing)
        End Sub

        Public Overloads Sub hangupCallAsync(ByVal token As String, ByVal ramal As String, ByVal agente As String, ByVal userState As Object)
            If (Me.hangupCallOperationCompleted Is Nothing) Then
                Me.hangupCallOperationCompleted = AddressOf Me.OnhangupCallOperationCompleted
            End If
            ' Asynchronous form with the same three-String array, completed through
            ' hangupCallCompleted.
            Me.InvokeAsync("hangupCall", New Object() {token, ramal, agente}, Me.hangupCallOperationCompleted, userState)
        End Sub

        Private Sub OnhangupCallOperationCompleted(ByVal arg As Object)
            If (Not (Me.hangupCallCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent hangupCallCompleted(Me, New hangupCallCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' Five String parameters: token, srcramal, dstramal, agente, tipo. As in hangupCall,
        ''' agente is sent as text here.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("urn:WSUSCALL#monitExten", RequestNamespace:="urn:WSUSCALL", ResponseNamespace:="urn:WSUSCALL")>  _
        Public Function monitExten(ByVal token As String, ByVal srcramal As String, ByVal dstramal As String, ByVal agente As String, ByVal tipo As String) As <System.Xml.Serialization.SoapElementAttribute("return")> String
            ' With every parameter a String, a mistake in this order compiles cleanly and only
            ' shows up in the service's behaviour.
            Dim results() As Object = Me.Invoke("monitExten", New Object() {token, srcramal, dstramal, agente, tipo})
            Return CType(results(0),String)
        End Function

        Public Overloads Sub monitExtenAsync(ByVal token As String, ByVal srcramal As String, ByVal dstramal As String, ByVal agente As String, ByVal tipo As String)
            Me.monitExtenAsync(token, srcramal, dstramal, agente, tipo, Nothing)
        End Sub

        Public Overloads Sub monitExtenAsync(ByVal token As String, ByVal srcramal As String, ByVal dstramal As String, ByVal agente As String, ByVal tipo As String, ByVal userState As Object)
            If (Me.monitExtenOperationCompleted Is Nothing) Then
                Me.monitExtenOperationCompleted = AddressOf Me.OnmonitExtenOperationCompleted
            End If
            ' The same five-argument array is sent asynchronously.
            Me.InvokeAsync("monitExten", New Object() {token, srcramal, dstramal, agente, tipo}, Me.monitExtenOperationCompleted, userState)
        End Sub

        Private Sub OnmonitExtenOperationCompleted(ByVal arg As Object)
            ' Same skip-or-raise dispatch as the other callbacks, here for monitExtenCompleted.
            If (Not (Me.monitExtenCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent monitExtenCompleted(Me, New monitExtenCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' Takes token and a ramal String.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("urn:WSUSCALL#getExtens", RequestNamespace:="urn:WSUSCALL", ResponseNamespace:="urn:WSUSCALL")>  _
        Public Function getExtens(ByVal token As String, ByVal ramal As String) As <System.Xml.Serialization.SoapElementAttribute("return")> String
            Dim results() As Object = Me.Invoke("getExtens", New Object() {token, ramal})
            Return CType(results(0),String)
        End Function

        Public Overloads Sub getExtensAsync(ByVal token As String, ByVal ramal As String)
            Me.getExtensAsync(token, ramal, Nothing)
        End Sub

        Public Overloads Sub getExtensAsync(ByVal token As String, ByVal ramal As String, ByVal userState As Object)
            If (Me.getExtensOperationCompleted Is Nothing) Then
                Me.getExtensOperationCompleted = AddressOf Me.OngetExtensOperationCompleted
            End If
            ' Asynchronous form with the same two-argument array.
            Me.InvokeAsync("getExtens", New Object() {token, ramal}, Me.getExtensOperationCompleted, userState)
        End Sub

        Private Sub OngetExtensOperationCompleted(ByVal arg As Object)
            If (Not (Me.getExtensCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent getExtensCompleted(Me, New getExtensCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' tipo comes before ramal. Both are Strings, so passing them swapped compiles without
        ''' error.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("urn:WSUSCALL#extenStatus", RequestNamespace:="urn:WSUSCALL", ResponseNamespace:="urn:WSUSCALL")>  _
        Public Function extenStatus(ByVal token As String, ByVal tipo As String, ByVal ramal As String) As <System.Xml.Serialization.SoapElementAttribute("return")> String
            ' Three arguments sent in the order token, tipo, ramal.
            Dim results() As Object = Me.Invoke("extenStatus", New Object() {token, tipo, ramal})
            Return CType(results(0),String)
        End Function

        Public Overloads Sub extenStatusAsync(ByVal token As String, ByVal tipo As String, ByVal ramal As String)
            Me.extenStatusAsync(token, tipo, ramal, Nothing)
        End Sub

        Public Overloads Sub extenStatusAsync(ByVal token As String, ByVal tipo As String, ByVal ramal As String, ByVal userState As Object)
            If (Me.extenStatusOperationCompleted Is Nothing) Then
                Me.extenStatusOperationCompleted = AddressOf Me.OnextenStatusOperationCompleted
            End If
            ' Asynchronous form keeping the same tipo-then-ramal order.
            Me.InvokeAsync("extenStatus", New Object() {token, tipo, ramal}, Me.extenStatusOperationCompleted, userState)
        End Sub

        Private Sub OnextenStatusOperationCompleted(ByVal arg As Object)
            If (Not (Me.extenStatusCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent extenStatusCompleted(Me, New extenStatusCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' fila is an Integer; queueStatus takes the same two arguments, and the two differ only by
        ''' operation name.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("urn:WSUSCALL#getQueue", RequestNamespace:="urn:WSUSCALL", ResponseNamespace:="urn:WSUSCALL")>  _
        Public Function getQueue(ByVal token As String, ByVal fila As Integer) As <System.Xml.Serialization.SoapElementAttribute("return")> String
            ' Two arguments in the order token, fila.
            Dim results() As Object = Me.Invoke("getQueue", New Object() {token, fila})
            Return CType(results(0),String)
        End Function

        Public Overloads Sub getQueueAsync(ByVal token As String, ByVal fila As Integer)
            Me.getQueueAsync(token, fila, Nothing)
        End Sub

        Public Overloads Sub getQueueAsync(ByVal token As String, ByVal fila As Integer, ByVal userState As Object)
            If (Me.getQueueOperationCompleted Is Nothing) Then
                Me.getQueueOperationCompleted = AddressOf Me.OngetQueueOperationCompleted
            End If
            ' Asynchronous form with the same token and fila pair.
            Me.InvokeAsync("getQueue", New Object() {token, fila}, Me.getQueueOperationCompleted, userState)
        End Sub

        Private Sub OngetQueueOperationCompleted(ByVal arg As Object)
            If (Not (Me.getQueueCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent getQueueCompleted(Me, New getQueueCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' Same parameter shape as getQueue; the operation string passed to Invoke is what makes it
        ''' a different call.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("urn:WSUSCALL#queueStatus", RequestNamespace:="urn:WSUSCALL", ResponseNamespace:="urn:WSUSCALL")>  _
        Public Function queueStatus(ByVal token As String, ByVal fila As Integer) As <System.Xml.Serialization.SoapElementAttribute("return")> String
            Dim results() As Object = Me.Invoke("queueStatus", New Object() {token, fila})
            Return CType(results(0),String)
        End Function

        Public Overloads Sub queueStatusAsync(ByVal token As String, ByVal fila As Integer)
            Me.queueStatusAsync(token, fila, Nothing)
        End Sub

        Public Overloads Sub queueStatusAsync(ByVal token As String, ByVal fila As Integer, ByVal userState As Object)
            If (Me.queueStatusOperationCompleted Is Nothing) Then
                Me.queueStatusOperationCompleted = AddressOf Me.OnqueueStatusOperationCompleted
            End If
            ' Asynchronous form with the same token and fila pair.
            Me.InvokeAsync("queueStatus", New Object() {token, fila}, Me.queueStatusOperationCompleted, userState)
        End Sub

        Private Sub OnqueueStatusOperationCompleted(ByVal arg As Object)
            If (Not (Me.queueStatusCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent queueStatusCompleted(Me, New queueStatusCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' Takes only the date range as Strings, with no other filter, unlike cdrSearch and cdrURA.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("urn:WSUSCALL#cdrTariff", RequestNamespace:="urn:WSUSCALL", ResponseNamespace:="urn:WSUSCALL")>  _
        Public Function cdrTariff(ByVal token As String, ByVal dataini As String, ByVal datafin As String) As <System.Xml.Serialization.SoapElementAttribute("return")> String
            ' Three arguments in the order token, dataini, datafin.
            Dim results() As Object = Me.Invoke("cdrTariff", New Object() {token, dataini, datafin})
            Return CType(results(0),String)
        End Function

        Public Overloads Sub cdrTariffAsync(ByVal token As String, ByVal dataini As String, ByVal datafin As String)
            Me.cdrTariffAsync(token, dataini, datafin, Nothing)
        End Sub

        Public Overloads Sub cdrTariffAsync(ByVal token As String, ByVal dataini As String, ByVal datafin As String, ByVal userState As Object)
            If (Me.cdrTariffOperationCompleted Is Nothing) Then
                Me.cdrTariffOperationCompleted = AddressOf Me.OncdrTariffOperationCompleted
            End If
            ' The same three arguments are sent asynchronously.
            Me.InvokeAsync("cdrTariff", New Object() {token, dataini, datafin}, Me.cdrTariffOperationCompleted, userState)
        End Sub

        Private Sub OncdrTariffOperationCompleted(ByVal arg As Object)
            If (Not (Me.cdrTariffCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent cdrTariffCompleted(Me, New cdrTariffCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' Token only; the whole reply is the single returned String.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("urn:WSUSCALL#listTrunk", RequestNamespace:="urn:WSUSCALL", ResponseNamespace:="urn:WSUSCALL")>  _
        Public Function listTrunk(ByVal token As String) As <System.Xml.Serialization.SoapElementAttribute("return")> String
            Dim results() As Object = Me.Invoke("listTrunk", New Object() {token})
            Return CType(results(0),String)
        End Function

        Public Overloads Sub listTrunkAsync(ByVal token As String)
            Me.listTrunkAsync(token, Nothing)
        End Sub

        Public Overloads Sub listTrunkAsync(ByVal token As String, ByVal userState As Object)
            If (Me.listTrunkOperationCompleted Is Nothing) Then
                Me.listTrunkOperationCompleted = AddressOf Me.OnlistTrunkOperationCompleted
            End If
            ' Asynchronous form with the single-token array.
            Me.InvokeAsync("listTrunk", New Object() {token}, Me.listTrunkOperationCompleted, userState)
        End Sub

        Private Sub OnlistTrunkOperationCompleted(ByVal arg As Object)
            If (Not (Me.listTrunkCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent listTrunkCompleted(Me, New listTrunkCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' Fifteen parameters. idura and categoria are Integers and the rest are Strings. cti_info1
        ''' to cti_info10 are separate parameters rather than an array, so each travels as its own
        ''' named RPC part.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("urn:WSUSCALL#startCallura", RequestNamespace:="urn:WSUSCALL", ResponseNamespace:="urn:WSUSCALL")>  _
        Public Function startCallura(ByVal token As String, ByVal idura As Integer, ByVal destino As String, ByVal categoria As Integer, ByVal idcti As String, ByVal cti_info1 As String, ByVal cti_info2 As String, ByVal cti_info3 As String, ByVal cti_info4 As String, ByVal cti_info5 As String, ByVal cti_info6 As String, ByVal cti_info7 As String, ByVal cti_info8 As String, ByVal cti_info9 As String, ByVal cti_info10 As String) As <System.Xml.Serialization.SoapElementAttribute("return")> String
            ' The array must hold exactly fifteen values in signature order. A missing or extra
            ' element would no longer match the parameter list Invoke builds from this method's
            ' signature.
            Dim results() As Object = Me.Invoke("startCallura", New Object() {token, idura, destino, categoria, idcti, cti_info1, cti_info2, cti_info3, cti_info4, cti_info5, cti_info6, cti_info7, cti_info8, cti_info9, cti_info10})
            Return CType(results(0),String)
        End Function

        Public Overloads Sub startCalluraAsync(ByVal token As String, ByVal idura As Integer, ByVal destino As String, ByVal categoria As Integer, ByVal idcti As String, ByVal cti_info1 As String, ByVal cti_info2 As String, ByVal cti_info3 As String, ByVal cti_info4 As String, ByVal cti_info5 As String, ByVal cti_info6 As String, ByVal cti_info7 As String, ByVal cti_info8 As String, ByVal cti_info9 As String, ByVal cti_info10 As String)
            ' Forwards all fifteen arguments and adds Nothing as userState.
            Me.startCalluraAsync(token, idura, destino, categoria, idcti, cti_info1, cti_info2, cti_info3, cti_info4, cti_info5, cti_info6, cti_info7, cti_info8, cti_info9, cti_info10, Nothing)
        End Sub

        Public Overloads Sub startCalluraAsync(ByVal token As String, ByVal idura As Integer, ByVal destino As String, ByVal categoria As Integer, ByVal idcti As String, ByVal cti_info1 As String, ByVal cti_info2 As String, ByVal cti_info3 As String, ByVal cti_info4 As String, ByVal cti_info5 As String, ByVal cti_info6 As String, ByVal cti_info7 As String, ByVal cti_info8 As String, ByVal cti_info9 As String, ByVal cti_info10 As String, ByVal userState As Object)
            If (Me.startCalluraOperationCompleted Is Nothing) Then
                Me.startCalluraOperationCompleted = AddressOf Me.OnstartCalluraOperationCompleted
            End If
            ' Repeats the fifteen-element array of the blocking call. Any change to the parameter
            ' list has to be made here, in the short overload and in startCallura alike.
            Me.InvokeAsync("startCallura", New Object() {token, idura, destino, categoria, idcti, cti_info1, cti_info2, cti_info3, cti_info4, cti_info5, cti_info6, cti_info7, cti_info8, cti_info9, cti_info10}, Me.startCalluraOperationCompleted, userState)
        End Sub

        Private Sub OnstartCalluraOperationCompleted(ByVal arg As Object)
            ' Dispatch for startCalluraCompleted follows the same pattern: nothing happens unless
            ' a handler is attached.
            If (Not (Me.startCalluraCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent startCalluraCompleted(Me, New startCalluraCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' idura is an Integer; the reply comes back as a single String.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("urn:WSUSCALL#listURA", RequestNamespace:="urn:WSUSCALL", ResponseNamespace:="urn:WSUSCALL")>  _
        Public Function listURA(ByVal token As String, ByVal idura As Integer) As <System.Xml.Serialization.SoapElementAttribute("return")> String
            Dim results() As Object = Me.Invoke("listURA", New Object() {token, idura})
            Return CType(results(0),String)
        End Function

        Public Overloads Sub listURAAsync(ByVal token As String, ByVal idura As Integer)
            Me.listURAAsync(token, idura, Nothing)
        End Sub

        Public Overloads Sub listURAAsync(ByVal token As String, ByVal idura As Integer, ByVal userState As Object)
            If (Me.listURAOperationCompleted Is Nothing) Then
                Me.listURAOperationCompleted = AddressOf Me.OnlistURAOperationCompleted
            End If
            ' Asynchronous form with the same token and idura pair.
            Me.InvokeAsync("listURA", New Object() {token, idura}, Me.listURAOperationCompleted, userState)
        End Sub

        Private Sub OnlistURAOperationCompleted(ByVal arg As Object)
            If (Not (Me.listURACompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent listURACompleted(Me, New listURACompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' The order is token, dataini, datafin, idura, idunico. It differs from cdrSearch, where
        ''' idunico follows origem and destino, so the two argument lists cannot be copied between
        ''' the calls.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("urn:WSUSCALL#cdrURA", RequestNamespace:="urn:WSUSCALL", ResponseNamespace:="urn:WSUSCALL")>  _
        Public Function cdrURA(ByVal token As String, ByVal dataini As String, ByVal datafin As String, ByVal idura As Integer, ByVal idunico As String) As <System.Xml.Serialization.SoapElementAttribute("return")> String
            ' idura is boxed as an Integer between the date strings and idunico.
            Dim results() As Object = Me.Invoke("cdrURA", New Object() {token, dataini, datafin, idura, idunico})
            Return CType(results(0),String)
        End Function

        Public Overloads Sub cdrURAAsync(ByVal token As String, ByVal dataini As String, ByVal datafin As String, ByVal idura As Integer, ByVal idunico As String)
            Me.cdrURAAsync(token, dataini, datafin, idura, idunico, Nothing)
        End Sub

        Public Overloads Sub cdrURAAsync(ByVal token As String, ByVal dataini As String, ByVal datafin As String, ByVal idura As Integer, ByVal idunico As String, ByVal userState As Object)
            If (Me.cdrURAOperationCompleted Is Nothing) Then
                Me.cdrURAOperationCompleted = AddressOf Me.OncdrURAOperationCompleted
            End If
            ' The asynchronous form sends the same five values in the same order.
            Me.InvokeAsync("cdrURA", New Object() {token, dataini, datafin, idura, idunico}, Me.cdrURAOperationCompleted, userState)
        End Sub

        Private Sub OncdrURAOperationCompleted(ByVal arg As Object)
            ' Last callback of the set: it raises cdrURACompleted only when a handler is attached,
            ' and otherwise drops the result.
            If (Not (Me.cdrURACompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent cdrURACompleted(Me, New cdrURACompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' Exposes the base cancellation under this class. The userState given here must be the
        ''' same object passed to the Async overload of the call to be cancelled.
        ''' </summary>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            MyBase.CancelAsync(userState)
        End Sub

        ''' <summary>
        ''' Decides whether a URL counts as a local endpoint. Both the constructor and the Url
        ''' setter rely on it to decide whether default credentials may be switched automatically.
        ''' </summary>
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            ' A URL that is Nothing counts as not local, so the Url setter treats an unset base
            ' URL as remote.
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            ' A relative or malformed string makes the Uri constructor throw UriFormatException.
            ' That exception propagates out of the Url setter or the constructor.
            Dim wsUri As System.Uri = New System.Uri(url)
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            Return false
        End Function
    End Class

End Namespace
