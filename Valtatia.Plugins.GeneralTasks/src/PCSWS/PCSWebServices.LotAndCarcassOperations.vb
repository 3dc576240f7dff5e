' Acts as the client side of a remote SOAP web service: it asks for the service's About text and
' date, looks up lot IDs and piece counts, verifies lot data, and reads or saves lot, carcass and
' boning group records keyed by kill number or lot ID. Each operation has a blocking form that
' calls Invoke, a Begin/End pair built on BeginInvoke and EndInvoke, and, for all but
' SaveCarcassBoningGroup, an event-based XxxAsync form. The XxxAsync form calls InvokeAsync and
' reports back through a private On...OperationCompleted callback that raises the matching
' Completed event. The operation name string passed to the base class must equal the name of the
' method carrying the SoapDocumentMethodAttribute, because SoapHttpClientProtocol looks up the
' SOAP action, namespaces and message shape by that name. The Begin, End and Async forms carry no
' attribute and rely on that lookup. Completion delegates sit in per-operation fields that the
' Async methods fill on first use and reuse afterwards.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace PCSWS
    
    Partial Public Class PCSWebServices
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' The first argument is the SOAPAction header value. Literal use with Wrapped style sends
        ''' one request element named after the operation, whose children are the parameters in
        ''' signature order. About takes no parameters, so that wrapper element is empty.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org//PCSWebServices/About", RequestNamespace:="http://tempuri.org//PCSWebServices", ResponseNamespace:="http://tempuri.org//PCSWebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function About() As String
            ' New Object(-1) {} is a zero-length array, the form used for both parameterless
            ' operations. Invoke blocks until the HTTP reply arrives. A server fault surfaces as a
            ' SoapException and a transport failure as a WebException, so errors reach callers as
            ' exceptions, not as return values.
            Dim results() As Object = Me.Invoke("About", New Object(-1) {})
            ' Invoke returns the return value at index 0, followed by any out parameters, and none
            ' are declared here. With Option Strict Off, CType converts at run time, and a reply
            ' with no value gives Nothing for a String.
            Return CType(results(0),String)
        End Function
        
        ''' <summary>
        ''' Starts the same request without blocking the caller. The callback may run on a thread
        ''' other than the caller's, and asyncState comes back through IAsyncResult.AsyncState. The
        ''' returned IAsyncResult must later go to EndAbout to collect the result or the error.
        ''' </summary>
        Public Function BeginAbout(ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("About", New Object(-1) {}, callback, asyncState)
        End Function
        
        Public Function EndAbout(ByVal asyncResult As System.IAsyncResult) As String
            ' EndInvoke waits if the call is still running and rethrows any fault or transport
            ' error raised while it ran. Exceptions from this path therefore surface here, not in
            ' BeginAbout.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),String)
        End Function
        
        ''' <summary>
        ''' Passes Nothing as the user state, which the AboutCompleted event then reports back
        ''' unchanged as its UserState.
        ''' </summary>
        Public Overloads Sub AboutAsync()
            Me.AboutAsync(Nothing)
        End Sub
        
        Public Overloads Sub AboutAsync(ByVal userState As Object)
            ' The completion delegate is created once and kept in the field, so later calls reuse
            ' the same callback instead of building a new delegate each time.
            If (Me.AboutOperationCompleted Is Nothing) Then
                Me.AboutOperationCompleted = AddressOf Me.OnAboutOperationCompleted
            End If
            ' InvokeAsync captures the caller's synchronization context through an AsyncOperation.
            ' On a UI thread, the callback, and so the AboutCompleted event, runs back on that
            ' thread. userState is kept with the pending call and is also the token that
            ' CancelAsync takes to cancel it.
            Me.InvokeAsync("About", New Object(-1) {}, Me.AboutOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Takes Object because SendOrPostCallback has one Object parameter; the base class always
        ''' passes an InvokeCompletedEventArgs here.
        ''' </summary>
        Private Sub OnAboutOperationCompleted(ByVal arg As Object)
            ' AboutCompletedEvent is the hidden backing field Visual Basic creates for the
            ' AboutCompleted event, and it is Nothing while no handler is attached. In that case
            ' nothing is raised, and the result and any error go unseen.
            If (Not (Me.AboutCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Results, Error, Cancelled and UserState are copied unchanged into the
                ' operation's own argument type. Handlers should look at Error and Cancelled
                ' before reading a result, since a failed or cancelled call has no usable reply.
                RaiseEvent AboutCompleted(Me, New AboutCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Same binding as About; the reply is read as an xs:dateTime and mapped to a Visual Basic
        ''' Date.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org//PCSWebServices/GetDateTime", RequestNamespace:="http://tempuri.org//PCSWebServices", ResponseNamespace:="http://tempuri.org//PCSWebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetDateTime() As Date
            ' The request again carries an empty wrapper element. The date returned is produced by
            ' the remote side, not by the local machine.
            Dim results() As Object = Me.Invoke("GetDateTime", New Object(-1) {})
            ' CType unboxes the deserialized Date. Converting Nothing would give the default Date,
            ' midnight of 1/1/0001, rather than an error.
            Return CType(results(0),Date)
        End Function
        
        ''' <summary>
        ''' Begin half of the pair; the IAsyncResult it returns is the one EndGetDateTime needs.
        ''' </summary>
        Public Function BeginGetDateTime(ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("GetDateTime", New Object(-1) {}, callback, asyncState)
        End Function
        
        Public Function EndGetDateTime(ByVal asyncResult As System.IAsyncResult) As Date
            ' Rethrows any error from the asynchronous request before the Date is unboxed.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),Date)
        End Function
        
        ''' <summary>
        ''' Forwards with a Nothing user state, so handlers cannot tell concurrent calls apart by
        ''' UserState.
        ''' </summary>
        Public Overloads Sub GetDateTimeAsync()
            Me.GetDateTimeAsync(Nothing)
        End Sub
        
        Public Overloads Sub GetDateTimeAsync(ByVal userState As Object)
            ' Each operation has its own cached delegate field, so completions of different
            ' operations never share a callback.
            If (Me.GetDateTimeOperationCompleted Is Nothing) Then
                Me.GetDateTimeOperationCompleted = AddressOf Me.OnGetDateTimeOperationCompleted
            End If
            ' The zero-length array matches the sync form; the parameter list must stay identical
            ' across all three calling styles.
            Me.InvokeAsync("GetDateTime", New Object(-1) {}, Me.GetDateTimeOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetDateTimeOperationCompleted(ByVal arg As Object)
            ' Skips building event arguments when GetDateTimeCompleted has no subscribers.
            If (Not (Me.GetDateTimeCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetDateTimeCompleted(Me, New GetDateTimeCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' The kill number travels as an xs:long child element named after the parameter,
        ''' lngKillNumber. Renaming the parameter changes the element name the server receives.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org//PCSWebServices/GradeMSACarcasseData", RequestNamespace:="http://tempuri.org//PCSWebServices", ResponseNamespace:="http://tempuri.org//PCSWebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GradeMSACarcasseData(ByVal lngKillNumber As Long) As String
            ' The one-element array holds the kill number boxed as Long. Its order must match this
            ' method's signature, which is what the serializer walks to name each value.
            Dim results() As Object = Me.Invoke("GradeMSACarcasseData", New Object() {lngKillNumber})
            ' The string is returned as sent by the remote side; this proxy does not parse or
            ' check its content.
            Return CType(results(0),String)
        End Function
        
        ''' <summary>
        ''' Passing the same operation name lets the Begin form share the sync method's attribute
        ''' and message shape.
        ''' </summary>
        Public Function BeginGradeMSACarcasseData(ByVal lngKillNumber As Long, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("GradeMSACarcasseData", New Object() {lngKillNumber}, callback, asyncState)
        End Function
        
        Public Function EndGradeMSACarcasseData(ByVal asyncResult As System.IAsyncResult) As String
            ' The string is read from index 0 after EndInvoke has rethrown any failure.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),String)
        End Function
        
        ''' <summary>
        ''' Forwards with Nothing as user state.
        ''' </summary>
        Public Overloads Sub GradeMSACarcasseDataAsync(ByVal lngKillNumber As Long)
            Me.GradeMSACarcasseDataAsync(lngKillNumber, Nothing)
        End Sub
        
        Public Overloads Sub GradeMSACarcasseDataAsync(ByVal lngKillNumber As Long, ByVal userState As Object)
            ' OnGradeMSACarcasseDataOperationCompleted is bound once per proxy instance and then
            ' reused for each later call.
            If (Me.GradeMSACarcasseDataOperationCompleted Is Nothing) Then
                Me.GradeMSACarcasseDataOperationCompleted = AddressOf Me.OnGradeMSACarcasseDataOperationCompleted
            End If
            Me.InvokeAsync("GradeMSACarcasseData", New Object() {lngKillNumber}, Me.GradeMSACarcasseDataOperationCompleted, userState)
        End Sub
        
        Private Sub OnGradeMSACarcasseDataOperationCompleted(ByVal arg As Object)
            ' With no GradeMSACarcasseDataCompleted handler attached, the completed call is
            ' ignored.
            If (Not (Me.GradeMSACarcasseDataCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GradeMSACarcasseDataCompleted(Me, New GradeMSACarcasseDataCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' The reply is read as xs:long, so the lot ID comes back as a Long rather than as text.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org//PCSWebServices/GetLotIDFromKillNumber", RequestNamespace:="http://tempuri.org//PCSWebServices", ResponseNamespace:="http://tempuri.org//PCSWebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetLotIDFromKillNumber(ByVal lngKillNumber As Long) As Long
            Dim results() As Object = Me.Invoke("GetLotIDFromKillNumber", New Object() {lngKillNumber})
            ' Run-time conversion of Nothing to Long yields 0, so a 0 here can mean an empty reply
            ' rather than a real lot.
            Return CType(results(0),Long)
        End Function
        
        ''' <summary>
        ''' Uses the same one-element argument array as the blocking call.
        ''' </summary>
        Public Function BeginGetLotIDFromKillNumber(ByVal lngKillNumber As Long, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("GetLotIDFromKillNumber", New Object() {lngKillNumber}, callback, asyncState)
        End Function
        
        Public Function EndGetLotIDFromKillNumber(ByVal asyncResult As System.IAsyncResult) As Long
            Dim results() As Object = Me.EndInvoke(asyncResult)
            ' Unboxes index 0 to Long after EndInvoke has rethrown any failure.
            Return CType(results(0),Long)
        End Function
        
        Public Overloads Sub GetLotIDFromKillNumberAsync(ByVal lngKillNumber As Long)
            Me.GetLotIDFromKillNumberAsync(lngKillNumber, Nothing)
        End Sub
        
        Public Overloads Sub GetLotIDFromKillNumberAsync(ByVal lngKillNumber As Long, ByVal userState As Object)
            If (Me.GetLotIDFromKillNumberOperationCompleted Is Nothing) Then
                ' Delegate for GetLotIDFromKillNumber is cached here on first use.
                Me.GetLotIDFromKillNumberOperationCompleted = AddressOf Me.OnGetLotIDFromKillNumberOperationCompleted
            End If
            ' userState comes back in GetLotIDFromKillNumberCompletedEventArgs, so a caller can
            ' match replies to kill numbers by passing the kill number as the state.
            Me.InvokeAsync("GetLotIDFromKillNumber", New Object() {lngKillNumber}, Me.GetLotIDFromKillNumberOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetLotIDFromKillNumberOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetLotIDFromKillNumberCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetLotIDFromKillNumberCompleted(Me, New GetLotIDFromKillNumberCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' The argument is a transaction ID sent as xs:long, and the reply is read as xs:int.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org//PCSWebServices/GetPiecesFromTransactionID", RequestNamespace:="http://tempuri.org//PCSWebServices", ResponseNamespace:="http://tempuri.org//PCSWebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetPiecesFromTransactionID(ByVal lngTransactionID As Long) As Integer
            Dim results() As Object = Me.Invoke("GetPiecesFromTransactionID", New Object() {lngTransactionID})
            ' Unboxes to Integer. A reply that does not fit Integer fails while the response is
            ' deserialized, before this line runs.
            Return CType(results(0),Integer)
        End Function
        
        Public Function BeginGetPiecesFromTransactionID(ByVal lngTransactionID As Long, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Begin form; the transaction ID is boxed into the same one-element array as in the
            ' blocking call.
            Return Me.BeginInvoke("GetPiecesFromTransactionID", New Object() {lngTransactionID}, callback, asyncState)
        End Function
        
        Public Function EndGetPiecesFromTransactionID(ByVal asyncResult As System.IAsyncResult) As Integer
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),Integer)
        End Function
        
        Public Overloads Sub GetPiecesFromTransactionIDAsync(ByVal lngTransactionID As Long)
            Me.GetPiecesFromTransactionIDAsync(lngTransactionID, Nothing)
        End Sub
        
        Public Overloads Sub GetPiecesFromTransactionIDAsync(ByVal lngTransactionID As Long, ByVal userState As Object)
            ' Caches OnGetPiecesFromTransactionIDOperationCompleted on the first Async call.
            If (Me.GetPiecesFromTransactionIDOperationCompleted Is Nothing) Then
                Me.GetPiecesFromTransactionIDOperationCompleted = AddressOf Me.OnGetPiecesFromTransactionIDOperationCompleted
            End If
            Me.InvokeAsync("GetPiecesFromTransactionID", New Object() {lngTransactionID}, Me.GetPiecesFromTransactionIDOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetPiecesFromTransactionIDOperationCompleted(ByVal arg As Object)
            ' No event is raised, and the piece count is lost, when no handler is attached.
            If (Not (Me.GetPiecesFromTransactionIDCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetPiecesFromTransactionIDCompleted(Me, New GetPiecesFromTransactionIDCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Same kill number input as GetLotIDFromKillNumber, but the reply is read as xs:string,
        ''' not xs:long.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org//PCSWebServices/GetLotIDNoDateFromKillNumber", RequestNamespace:="http://tempuri.org//PCSWebServices", ResponseNamespace:="http://tempuri.org//PCSWebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetLotIDNoDateFromKillNumber(ByVal lngKillNumber As Long) As String
            Dim results() As Object = Me.Invoke("GetLotIDNoDateFromKillNumber", New Object() {lngKillNumber})
            ' The result stays a String. Callers that need the numeric lot ID should use
            ' GetLotIDFromKillNumber rather than parse this text.
            Return CType(results(0),String)
        End Function
        
        Public Function BeginGetLotIDNoDateFromKillNumber(ByVal lngKillNumber As Long, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Begin form for the string variant; finish it with EndGetLotIDNoDateFromKillNumber.
            Return Me.BeginInvoke("GetLotIDNoDateFromKillNumber", New Object() {lngKillNumber}, callback, asyncState)
        End Function
        
        Public Function EndGetLotIDNoDateFromKillNumber(ByVal asyncResult As System.IAsyncResult) As String
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub GetLotIDNoDateFromKillNumberAsync(ByVal lngKillNumber As Long)
            Me.GetLotIDNoDateFromKillNumberAsync(lngKillNumber, Nothing)
        End Sub
        
        Public Overloads Sub GetLotIDNoDateFromKillNumberAsync(ByVal lngKillNumber As Long, ByVal userState As Object)
            If (Me.GetLotIDNoDateFromKillNumberOperationCompleted Is Nothing) Then
                ' Lazily binds this operation's own completion callback.
                Me.GetLotIDNoDateFromKillNumberOperationCompleted = AddressOf Me.OnGetLotIDNoDateFromKillNumberOperationCompleted
            End If
            Me.InvokeAsync("GetLotIDNoDateFromKillNumber", New Object() {lngKillNumber}, Me.GetLotIDNoDateFromKillNumberOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetLotIDNoDateFromKillNumberOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetLotIDNoDateFromKillNumberCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Wraps the base results into GetLotIDNoDateFromKillNumberCompletedEventArgs for
                ' subscribers.
                RaiseEvent GetLotIDNoDateFromKillNumberCompleted(Me, New GetLotIDNoDateFromKillNumberCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Reply is an xs:boolean; the kill number is sent the same way as for the lookup
        ''' operations.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org//PCSWebServices/VerifyLotData", RequestNamespace:="http://tempuri.org//PCSWebServices", ResponseNamespace:="http://tempuri.org//PCSWebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function VerifyLotData(ByVal lngKillNumber As Long) As Boolean
            Dim results() As Object = Me.Invoke("VerifyLotData", New Object() {lngKillNumber})
            ' CType of Nothing to Boolean is False, so an empty reply reads the same as a failed
            ' check.
            Return CType(results(0),Boolean)
        End Function
        
        Public Function BeginVerifyLotData(ByVal lngKillNumber As Long, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Begin form of the verify call; pair it with EndVerifyLotData.
            Return Me.BeginInvoke("VerifyLotData", New Object() {lngKillNumber}, callback, asyncState)
        End Function
        
        Public Function EndVerifyLotData(ByVal asyncResult As System.IAsyncResult) As Boolean
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),Boolean)
        End Function
        
        Public Overloads Sub VerifyLotDataAsync(ByVal lngKillNumber As Long)
            Me.VerifyLotDataAsync(lngKillNumber, Nothing)
        End Sub
        
        Public Overloads Sub VerifyLotDataAsync(ByVal lngKillNumber As Long, ByVal userState As Object)
            If (Me.VerifyLotDataOperationCompleted Is Nothing) Then
                ' Caches OnVerifyLotDataOperationCompleted for reuse by later VerifyLotDataAsync
                ' calls.
                Me.VerifyLotDataOperationCompleted = AddressOf Me.OnVerifyLotDataOperationCompleted
            End If
            Me.InvokeAsync("VerifyLotData", New Object() {lngKillNumber}, Me.VerifyLotDataOperationCompleted, userState)
        End Sub
        
        Private Sub OnVerifyLotDataOperationCompleted(ByVal arg As Object)
            If (Not (Me.VerifyLotDataCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Raises VerifyLotDataCompleted with the base completion data passed through
                ' unchanged.
                RaiseEvent VerifyLotDataCompleted(Me, New VerifyLotDataCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Keyed by lot ID, not kill number; the Long from GetLotIDFromKillNumber has the matching
        ''' type.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org//PCSWebServices/GetLotMSAData", RequestNamespace:="http://tempuri.org//PCSWebServices", ResponseNamespace:="http://tempuri.org//PCSWebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetLotMSAData(ByVal lngLotID As Long) As String
            Dim results() As Object = Me.Invoke("GetLotMSAData", New Object() {lngLotID})
            ' Returned as an unparsed string.
            Return CType(results(0),String)
        End Function
        
        Public Function BeginGetLotMSAData(ByVal lngLotID As Long, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Begin form keyed by lot ID.
            Return Me.BeginInvoke("GetLotMSAData", New Object() {lngLotID}, callback, asyncState)
        End Function
        
        Public Function EndGetLotMSAData(ByVal asyncResult As System.IAsyncResult) As String
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub GetLotMSADataAsync(ByVal lngLotID As Long)
            Me.GetLotMSADataAsync(lngLotID, Nothing)
        End Sub
        
        Public Overloads Sub GetLotMSADataAsync(ByVal lngLotID As Long, ByVal userState As Object)
            If (Me.GetLotMSADataOperationCompleted Is Nothing) Then
                ' Binds the GetLotMSAData completion callback once.
                Me.GetLotMSADataOperationCompleted = AddressOf Me.OnGetLotMSADataOperationCompleted
            End If
            Me.InvokeAsync("GetLotMSAData", New Object() {lngLotID}, Me.GetLotMSADataOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetLotMSADataOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetLotMSADataCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Subscribers receive GetLotMSADataCompletedEventArgs carrying the original
                ' userState.
                RaiseEvent GetLotMSADataCompleted(Me, New GetLotMSADataCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Seven parameters become seven child elements, in signature order, under the
        ''' SaveLotMSAData wrapper element.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org//PCSWebServices/SaveLotMSAData", RequestNamespace:="http://tempuri.org//PCSWebServices", ResponseNamespace:="http://tempuri.org//PCSWebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function SaveLotMSAData(ByVal lngLotID As Long, ByVal intBreed As Integer, ByVal blnHGP As Boolean, ByVal blnRinse As Boolean, ByVal blnMFV As Boolean, ByVal strHung As String, ByVal blnSaleyard As Boolean) As Boolean
            ' The serializer pairs array positions with the signature's parameters: index 0 is
            ' lngLotID, 1 intBreed, 2 to 4 blnHGP, blnRinse and blnMFV, 5 strHung and 6
            ' blnSaleyard. Because the array is Object(), swapping two of the Booleans still
            ' compiles but sends each value under the other's element name.
            Dim results() As Object = Me.Invoke("SaveLotMSAData", New Object() {lngLotID, intBreed, blnHGP, blnRinse, blnMFV, strHung, blnSaleyard})
            ' The Boolean reply is the only value read; CType of Nothing gives False.
            Return CType(results(0),Boolean)
        End Function
        
        Public Function BeginSaveLotMSAData(ByVal lngLotID As Long, ByVal intBreed As Integer, ByVal blnHGP As Boolean, ByVal blnRinse As Boolean, ByVal blnMFV As Boolean, ByVal strHung As String, ByVal blnSaleyard As Boolean, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Must build the same seven-element array, in the same order, as the blocking form.
            Return Me.BeginInvoke("SaveLotMSAData", New Object() {lngLotID, intBreed, blnHGP, blnRinse, blnMFV, strHung, blnSaleyard}, callback, asyncState)
        End Function
        
        Public Function EndSaveLotMSAData(ByVal asyncResult As System.IAsyncResult) As Boolean
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),Boolean)
        End Function
        
        Public Overloads Sub SaveLotMSADataAsync(ByVal lngLotID As Long, ByVal intBreed As Integer, ByVal blnHGP As Boolean, ByVal blnRinse As Boolean, ByVal blnMFV As Boolean, ByVal strHung As String, ByVal blnSaleyard As Boolean)
            ' Forwards all seven values plus a Nothing user state.
            Me.SaveLotMSADataAsync(lngLotID, intBreed, blnHGP, blnRinse, blnMFV, strHung, blnSaleyard, Nothing)
        End Sub
        
        Public Overloads Sub SaveLotMSADataAsync(ByVal lngLotID As Long, ByVal intBreed As Integer, ByVal blnHGP As Boolean, ByVal blnRinse As Boolean, ByVal blnMFV As Boolean, ByVal strHung As String, ByVal blnSaleyard As Boolean, ByVal userState As Object)
            If (Me.SaveLotMSADataOperationCompleted Is Nothing) Then
                Me.SaveLotMSADataOperationCompleted = AddressOf Me.OnSaveLotMSADataOperationCompleted
            End If
            ' A third copy of the seven-element array; a parameter added to the operation must be
            ' added here, in SaveLotMSAData and in BeginSaveLotMSAData alike.
            Me.InvokeAsync("SaveLotMSAData", New Object() {lngLotID, intBreed, blnHGP, blnRinse, blnMFV, strHung, blnSaleyard}, Me.SaveLotMSADataOperationCompleted, userState)
        End Sub
        
        Private Sub OnSaveLotMSADataOperationCompleted(ByVal arg As Object)
            If (Not (Me.SaveLotMSADataCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Raised only when SaveLotMSADataCompleted has a handler attached.
                RaiseEvent SaveLotMSADataCompleted(Me, New SaveLotMSADataCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Eighteen parameters become eighteen child elements of the wrapper; Single values go out
        ''' as xs:float and Integer values as xs:int.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org//PCSWebServices/SaveCarcassMSAData", RequestNamespace:="http://tempuri.org//PCSWebServices", ResponseNamespace:="http://tempuri.org//PCSWebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function SaveCarcassMSAData(ByVal lngKillNumber As Long, ByVal strDNABarcode As String, ByVal sngLoinTemp As Single, ByVal intOSS As Integer, ByVal intEMA As Integer, ByVal intHumpHeight As Integer, ByVal strMeatColour As String, ByVal intFatColour As Integer, ByVal sngPHU As Single, ByVal sngAUSMB As Single, ByVal intMB As Integer, ByVal sngRibFat As Single, ByVal intRib As Integer, ByVal intGradeCode As Integer, ByVal intHidePullerDamage As Integer, ByVal intFailMisc As Integer, ByVal blnFatDist As Boolean, ByVal intOperator As Integer) As Boolean
            ' Index 0 is lngKillNumber and index 17 is intOperator. For example, intFatColour sits
            ' at index 7 and sngPHU at index 8, matching their places in the signature. A value
            ' placed out of order is sent under the wrong element name, or fails serialization if
            ' its type differs.
            Dim results() As Object = Me.Invoke("SaveCarcassMSAData", New Object() {lngKillNumber, strDNABarcode, sngLoinTemp, intOSS, intEMA, intHumpHeight, strMeatColour, intFatColour, sngPHU, sngAUSMB, intMB, sngRibFat, intRib, intGradeCode, intHidePullerDamage, intFailMisc, blnFatDist, intOperator})
            ' Only the Boolean return is read back; none of the eighteen inputs are echoed.
            Return CType(results(0),Boolean)
        End Function
        
        Public Function BeginSaveCarcassMSAData(ByVal lngKillNumber As Long, ByVal strDNABarcode As String, ByVal sngLoinTemp As Single, ByVal intOSS As Integer, ByVal intEMA As Integer, ByVal intHumpHeight As Integer, ByVal strMeatColour As String, ByVal intFatColour As Integer, ByVal sngPHU As Single, ByVal sngAUSMB As Single, ByVal intMB As Integer, ByVal sngRibFat As Single, ByVal intRib As Integer, ByVal intGradeCode As Integer, ByVal intHidePullerDamage As Integer, ByVal intFailMisc As Integer, ByVal blnFatDist As Boolean, ByVal intOperator As Integer, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' The Begin form repeats the eighteen-element array, and it must stay in step with the
            ' blocking form.
            Return Me.BeginInvoke("SaveCarcassMSAData", New Object() {lngKillNumber, strDNABarcode, sngLoinTemp, intOSS, intEMA, intHumpHeight, strMeatColour, intFatColour, sngPHU, sngAUSMB, intMB, sngRibFat, intRib, intGradeCode, intHidePullerDamage, intFailMisc, blnFatDist, intOperator}, callback, asyncState)
        End Function
        
        Public Function EndSaveCarcassMSAData(ByVal asyncResult As System.IAsyncResult) As Boolean
            Dim results() As Object = Me.EndInvoke(asyncResult)
            ' Unboxes the Boolean after EndInvoke has rethrown any failure.
            Return CType(results(0),Boolean)
        End Function
        
        Public Overloads Sub SaveCarcassMSADataAsync(ByVal lngKillNumber As Long, ByVal strDNABarcode As String, ByVal sngLoinTemp As Single, ByVal intOSS As Integer, ByVal intEMA As Integer, ByVal intHumpHeight As Integer, ByVal strMeatColour As String, ByVal intFatColour As Integer, ByVal sngPHU As Single, ByVal sngAUSMB As Single, ByVal intMB As Integer, ByVal sngRibFat As Single, ByVal intRib As Integer, ByVal intGradeCode As Integer, ByVal intHidePullerDamage As Integer, ByVal intFailMisc As Integer, ByVal blnFatDist As Boolean, ByVal intOperator As Integer)
            ' Forwards all eighteen values with a Nothing user state.
            Me.SaveCarcassMSADataAsync(lngKillNumber, strDNABarcode, sngLoinTemp, intOSS, intEMA, intHumpHeight, strMeatColour, intFatColour, sngPHU, sngAUSMB, intMB, sngRibFat, intRib, intGradeCode, intHidePullerDamage, intFailMisc, blnFatDist, intOperator, Nothing)
        End Sub
        
        Public Overloads Sub SaveCarcassMSADataAsync(ByVal lngKillNumber As Long, ByVal strDNABarcode As String, ByVal sngLoinTemp As Single, ByVal intOSS As Integer, ByVal intEMA As Integer, ByVal intHumpHeight As Integer, ByVal strMeatColour As String, ByVal intFatColour As Integer, ByVal sngPHU As Single, ByVal sngAUSMB As Single, ByVal intMB As Integer, ByVal sngRibFat As Single, ByVal intRib As Integer, ByVal intGradeCode As Integer, ByVal intHidePullerDamage As Integer, ByVal intFailMisc As Integer, ByVal blnFatDist As Boolean, ByVal intOperator As Integer, ByVal userState As Object)
            If (Me.SaveCarcassMSADataOperationCompleted Is Nothing) Then
                Me.SaveCarcassMSADataOperationCompleted = AddressOf Me.OnSaveCarcassMSADataOperationCompleted
            End If
            ' The Async form keeps a third copy of the eighteen-element array, in the same order
            ' as the other two.
            Me.InvokeAsync("SaveCarcassMSAData", New Object() {lngKillNumber, strDNABarcode, sngLoinTemp, intOSS, intEMA, intHumpHeight, strMeatColour, intFatColour, sngPHU, sngAUSMB, intMB, sngRibFat, intRib, intGradeCode, intHidePullerDamage, intFailMisc, blnFatDist, intOperator}, Me.SaveCarcassMSADataOperationCompleted, userState)
        End Sub
        
        Private Sub OnSaveCarcassMSADataOperationCompleted(ByVal arg As Object)
            If (Not (Me.SaveCarcassMSADataCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Passes the base completion data into SaveCarcassMSADataCompletedEventArgs
                ' unchanged.
                RaiseEvent SaveCarcassMSADataCompleted(Me, New SaveCarcassMSADataCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Two parameters, the kill number and the boning group text, are sent as child elements in
        ''' that order.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org//PCSWebServices/SaveCarcassBoningGroup", RequestNamespace:="http://tempuri.org//PCSWebServices", ResponseNamespace:="http://tempuri.org//PCSWebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function SaveCarcassBoningGroup(ByVal lngKillNumber As Long, ByVal strBoningGroup As String) As Boolean
            ' The string is sent as given; the Boolean reply comes from index 0.
            Dim results() As Object = Me.Invoke("SaveCarcassBoningGroup", New Object() {lngKillNumber, strBoningGroup})
            Return CType(results(0),Boolean)
        End Function
        
        Public Function BeginSaveCarcassBoningGroup(ByVal lngKillNumber As Long, ByVal strBoningGroup As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Begin form; collect its result with EndSaveCarcassBoningGroup.
            Return Me.BeginInvoke("SaveCarcassBoningGroup", New Object() {lngKillNumber, strBoningGroup}, callback, asyncState)
        End Function
        
        Public Function EndSaveCarcassBoningGroup(ByVal asyncResult As System.IAsyncResult) As Boolean
            ' EndInvoke rethrows any fault raised during the asynchronous save before the Boolean
            ' is read.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),Boolean)
        End Function
        
    End Class
    
End Namespace
