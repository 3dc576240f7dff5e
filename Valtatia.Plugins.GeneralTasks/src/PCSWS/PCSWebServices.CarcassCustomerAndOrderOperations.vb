Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace PCSWS
    
    Partial Public Class PCSWebServices
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        '''<remarks/>
        Public Overloads Sub SaveCarcassBoningGroupAsync(ByVal lngKillNumber As Long, ByVal strBoningGroup As String)
            ' Passing Nothing as the user state means handlers of SaveCarcassBoningGroupCompleted
            ' cannot tell this call apart from other pending calls of the same operation. It also
            ' means CancelAsync cannot single it out. Use the three-argument overload when calls
            ' may overlap.
            Me.SaveCarcassBoningGroupAsync(lngKillNumber, strBoningGroup, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub SaveCarcassBoningGroupAsync(ByVal lngKillNumber As Long, ByVal strBoningGroup As String, ByVal userState As Object)
            ' The completion delegate is built on the first async call and kept in the field, so
            ' every later call of this operation reuses it instead of allocating a new one. Two
            ' threads racing on the first call would each store an equivalent delegate to the same
            ' handler.
            If (Me.SaveCarcassBoningGroupOperationCompleted Is Nothing) Then
                Me.SaveCarcassBoningGroupOperationCompleted = AddressOf Me.OnSaveCarcassBoningGroupOperationCompleted
            End If
            ' InvokeAsync finds the SOAP metadata by looking up the named method on this client
            ' class, so the string must match that method's name exactly. The array must hold the
            ' arguments in that method's parameter order: kill number first, then boning group.
            ' The call returns at once, and the outcome arrives only through the delegate passed
            ' here.
            Me.InvokeAsync("SaveCarcassBoningGroup", New Object() {lngKillNumber, strBoningGroup}, Me.SaveCarcassBoningGroupOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Runs when the exchange ends, whether it succeeded, failed or was cancelled. The
        ''' event-based async machinery posts it through the synchronization context captured when
        ''' InvokeAsync was called, so a call started on a UI thread has its event raised back on
        ''' that thread.
        ''' </summary>
        Private Sub OnSaveCarcassBoningGroupOperationCompleted(ByVal arg As Object)
            ' VB's Not binds looser than Is, so this reads Not (handlers Is Nothing), and the
            ' event is raised only when at least one handler is attached. With none, the result
            ' and any error are dropped without a trace. SaveCarcassBoningGroupCompletedEvent is
            ' the hidden delegate field VB generates for the SaveCarcassBoningGroupCompleted
            ' event.
            If (Not (Me.SaveCarcassBoningGroupCompletedEvent) Is Nothing) Then
                ' The callback signature takes Object, so the argument is cast back to the
                ' InvokeCompletedEventArgs that InvokeAsync hands over. Any other type would throw
                ' InvalidCastException here.
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Results, Error, Cancelled and UserState are passed into the typed args
                ' unchanged. A server fault therefore reaches handlers through Error rather than
                ' being thrown, and handlers should check Error and Cancelled before reading any
                ' result.
                RaiseEvent SaveCarcassBoningGroupCompleted(Me, New SaveCarcassBoningGroupCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org//PCSWebServices/GetCarcassMSAData", RequestNamespace:="http://tempuri.org//PCSWebServices", ResponseNamespace:="http://tempuri.org//PCSWebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetCarcassMSAData(ByVal lngKillNumber As Long) As String
            ' Invoke blocks the calling thread until the response arrives, and it throws on
            ' failure (a SoapException for a server fault) rather than returning. Under wrapped
            ' literal rules each value becomes a child element named after its parameter, so
            ' renaming lngKillNumber changes the request the server receives.
            Dim results() As Object = Me.Invoke("GetCarcassMSAData", New Object() {lngKillNumber})
            ' Element 0 of the results array is the service's return value. Converting an Object
            ' that is Nothing to String leaves Nothing, so callers should test for Nothing before
            ' using string members on the result.
            Return CType(results(0),String)
        End Function
        
        '''<remarks/>
        Public Function BeginGetCarcassMSAData(ByVal lngKillNumber As Long, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' The returned IAsyncResult must later be passed to EndGetCarcassMSAData on this same
            ' client instance; that is the only place the string and any exception are delivered.
            ' The callback and asyncState go straight through to the framework.
            Return Me.BeginInvoke("GetCarcassMSAData", New Object() {lngKillNumber}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Function EndGetCarcassMSAData(ByVal asyncResult As System.IAsyncResult) As String
            ' EndInvoke blocks if the exchange has not finished yet and rethrows any fault from
            ' it, so errors from the Begin call surface here rather than in the callback.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),String)
        End Function
        
        '''<remarks/>
        Public Overloads Sub GetCarcassMSADataAsync(ByVal lngKillNumber As Long)
            ' Shorthand for the overload below; handlers of GetCarcassMSADataCompleted will see a
            ' UserState of Nothing for calls made this way.
            Me.GetCarcassMSADataAsync(lngKillNumber, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub GetCarcassMSADataAsync(ByVal lngKillNumber As Long, ByVal userState As Object)
            ' Same lazy setup as the other operations: the delegate is assigned on the first async
            ' call and then reused for every later one on this instance.
            If (Me.GetCarcassMSADataOperationCompleted Is Nothing) Then
                Me.GetCarcassMSADataOperationCompleted = AddressOf Me.OnGetCarcassMSADataOperationCompleted
            End If
            ' Only the kill number is sent. The string result reaches handlers through the
            ' completion event, because this method itself returns nothing.
            Me.InvokeAsync("GetCarcassMSAData", New Object() {lngKillNumber}, Me.GetCarcassMSADataOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetCarcassMSADataOperationCompleted(ByVal arg As Object)
            ' The typed args are created only when someone is listening, so an unobserved failure
            ' of this lookup leaves no record anywhere.
            If (Not (Me.GetCarcassMSADataCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetCarcassMSADataCompleted(Me, New GetCarcassMSADataCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org//PCSWebServices/CheckCarcassExists", RequestNamespace:="http://tempuri.org//PCSWebServices", ResponseNamespace:="http://tempuri.org//PCSWebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function CheckCarcassExists(ByVal lngKillNumber As Long) As Boolean
            ' A transport or server fault throws from Invoke, so reaching the next line means the
            ' server did answer.
            Dim results() As Object = Me.Invoke("CheckCarcassExists", New Object() {lngKillNumber})
            ' CType unboxes the Boolean. If results(0) is Nothing, the VB conversion yields False,
            ' so an absent value reads the same as a negative answer.
            Return CType(results(0),Boolean)
        End Function
        
        '''<remarks/>
        Public Function BeginCheckCarcassExists(ByVal lngKillNumber As Long, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' This form must be paired with EndCheckCarcassExists; no other member retrieves the
            ' Boolean for a Begin call.
            Return Me.BeginInvoke("CheckCarcassExists", New Object() {lngKillNumber}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Function EndCheckCarcassExists(ByVal asyncResult As System.IAsyncResult) As Boolean
            ' Waits for the response if it has not arrived yet, then rethrows any fault before the
            ' conversion below is reached.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),Boolean)
        End Function
        
        '''<remarks/>
        Public Overloads Sub CheckCarcassExistsAsync(ByVal lngKillNumber As Long)
            ' Calls made through this overload carry no user state, so overlapping existence
            ' checks cannot be matched to their kill numbers.
            Me.CheckCarcassExistsAsync(lngKillNumber, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub CheckCarcassExistsAsync(ByVal lngKillNumber As Long, ByVal userState As Object)
            If (Me.CheckCarcassExistsOperationCompleted Is Nothing) Then
                Me.CheckCarcassExistsOperationCompleted = AddressOf Me.OnCheckCarcassExistsOperationCompleted
            End If
            ' The completion args are built only from the results, error, cancel flag and user
            ' state (see the handler below), so the kill number does not come back. Pass a
            ' distinct userState for each check when the caller needs to pair each answer with its
            ' carcass.
            Me.InvokeAsync("CheckCarcassExists", New Object() {lngKillNumber}, Me.CheckCarcassExistsOperationCompleted, userState)
        End Sub
        
        Private Sub OnCheckCarcassExistsOperationCompleted(ByVal arg As Object)
            ' Same guard as the other completion handlers: with no subscriber, the Boolean answer
            ' and any error are discarded.
            If (Not (Me.CheckCarcassExistsCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent CheckCarcassExistsCompleted(Me, New CheckCarcassExistsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org//PCSWebServices/GetCarcassWeight", RequestNamespace:="http://tempuri.org//PCSWebServices", ResponseNamespace:="http://tempuri.org//PCSWebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetCarcassWeight(ByVal lngKillNumber As Long, ByVal strSide As String) As Single
            ' The side travels as free text beside the kill number, and no check is made here on
            ' its value. For example, GetCarcassWeight(1234, s) sends a wrapper element holding
            ' lngKillNumber with text 1234 and strSide with whatever s contains.
            Dim results() As Object = Me.Invoke("GetCarcassWeight", New Object() {lngKillNumber, strSide})
            ' Single keeps roughly seven significant digits, so a weight of 1234.56789 comes back
            ' as about 1234.568. A Nothing result converts to 0, which cannot be told apart from a
            ' real zero weight.
            Return CType(results(0),Single)
        End Function
        
        '''<remarks/>
        Public Function BeginGetCarcassWeight(ByVal lngKillNumber As Long, ByVal strSide As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Both arguments are captured in the array now, so later changes to the caller's
            ' variables do not affect the request. The result is collected with
            ' EndGetCarcassWeight.
            Return Me.BeginInvoke("GetCarcassWeight", New Object() {lngKillNumber, strSide}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Function EndGetCarcassWeight(ByVal asyncResult As System.IAsyncResult) As Single
            ' Rethrows any fault from the Begin call before converting; an absent value again
            ' becomes 0.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),Single)
        End Function
        
        '''<remarks/>
        Public Overloads Sub GetCarcassWeightAsync(ByVal lngKillNumber As Long, ByVal strSide As String)
            ' Forwards with no user state; when weights for both sides of one carcass are
            ' requested together, the handler cannot tell the two replies apart unless the
            ' three-argument overload is used.
            Me.GetCarcassWeightAsync(lngKillNumber, strSide, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub GetCarcassWeightAsync(ByVal lngKillNumber As Long, ByVal strSide As String, ByVal userState As Object)
            If (Me.GetCarcassWeightOperationCompleted Is Nothing) Then
                Me.GetCarcassWeightOperationCompleted = AddressOf Me.OnGetCarcassWeightOperationCompleted
            End If
            ' Replies may arrive in any order relative to the order of the calls, so callers
            ' tracking several weights should rely on userState rather than on completion order.
            Me.InvokeAsync("GetCarcassWeight", New Object() {lngKillNumber, strSide}, Me.GetCarcassWeightOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetCarcassWeightOperationCompleted(ByVal arg As Object)
            ' Raised only when a handler is attached; the Single result and any error are
            ' otherwise lost.
            If (Not (Me.GetCarcassWeightCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetCarcassWeightCompleted(Me, New GetCarcassWeightCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org//PCSWebServices/GetGradedCount", RequestNamespace:="http://tempuri.org//PCSWebServices", ResponseNamespace:="http://tempuri.org//PCSWebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetGradedCount(ByVal lngKillnumber As Long) As String
            ' Although the name suggests a count, the result is declared String, so callers must
            ' parse it themselves. The parameter is spelled lngKillnumber, and under wrapped
            ' literal rules that exact spelling becomes the element name on the wire.
            Dim results() As Object = Me.Invoke("GetGradedCount", New Object() {lngKillnumber})
            ' A missing value comes back as Nothing, so parsing code should handle that case as
            ' well as non-numeric text.
            Return CType(results(0),String)
        End Function
        
        '''<remarks/>
        Public Function BeginGetGradedCount(ByVal lngKillnumber As Long, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' The value is placed positionally; only the synchronous method's parameter names
            ' shape the XML, so the Begin and Async forms follow whatever spelling that method
            ' uses.
            Return Me.BeginInvoke("GetGradedCount", New Object() {lngKillnumber}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Function EndGetGradedCount(ByVal asyncResult As System.IAsyncResult) As String
            ' Any fault from the Begin call is rethrown here, not in the AsyncCallback.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),String)
        End Function
        
        '''<remarks/>
        Public Overloads Sub GetGradedCountAsync(ByVal lngKillnumber As Long)
            ' Shorthand with no user state, like the other two-overload pairs in this class.
            Me.GetGradedCountAsync(lngKillnumber, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub GetGradedCountAsync(ByVal lngKillnumber As Long, ByVal userState As Object)
            If (Me.GetGradedCountOperationCompleted Is Nothing) Then
                Me.GetGradedCountOperationCompleted = AddressOf Me.OnGetGradedCountOperationCompleted
            End If
            ' Uses the delegate prepared just above; the event args will carry the raw string
            ' exactly as the server sent it.
            Me.InvokeAsync("GetGradedCount", New Object() {lngKillnumber}, Me.GetGradedCountOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetGradedCountOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetGradedCountCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetGradedCountCompleted(Me, New GetGradedCountCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org//PCSWebServices/UploadOrderPicked", RequestNamespace:="http://tempuri.org//PCSWebServices", ResponseNamespace:="http://tempuri.org//PCSWebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function UploadOrderPicked(ByVal lngOrderNumber As Long, ByVal dsOrderData As System.Data.DataSet) As Boolean
            ' DataSet serializes itself with its schema written inline ahead of the data, so
            ' request size grows with both the table layout and the row count. The order number
            ' goes first in the array to match the parameter order.
            Dim results() As Object = Me.Invoke("UploadOrderPicked", New Object() {lngOrderNumber, dsOrderData})
            ' False may mean the server reported a failure or that no value came back, because
            ' converting Nothing to Boolean also yields False.
            Return CType(results(0),Boolean)
        End Function
        
        '''<remarks/>
        Public Function BeginUploadOrderPicked(ByVal lngOrderNumber As Long, ByVal dsOrderData As System.Data.DataSet, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' The DataSet is read when the request body is written, which may happen after this
            ' method returns. Leave it unchanged until EndUploadOrderPicked has been called.
            Return Me.BeginInvoke("UploadOrderPicked", New Object() {lngOrderNumber, dsOrderData}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Function EndUploadOrderPicked(ByVal asyncResult As System.IAsyncResult) As Boolean
            ' Pairs with BeginUploadOrderPicked; this is where serialization or server faults for
            ' that call appear.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),Boolean)
        End Function
        
        '''<remarks/>
        Public Overloads Sub UploadOrderPickedAsync(ByVal lngOrderNumber As Long, ByVal dsOrderData As System.Data.DataSet)
            ' No user state is attached, so a handler cannot tell which order a completion belongs
            ' to.
            Me.UploadOrderPickedAsync(lngOrderNumber, dsOrderData, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub UploadOrderPickedAsync(ByVal lngOrderNumber As Long, ByVal dsOrderData As System.Data.DataSet, ByVal userState As Object)
            If (Me.UploadOrderPickedOperationCompleted Is Nothing) Then
                Me.UploadOrderPickedOperationCompleted = AddressOf Me.OnUploadOrderPickedOperationCompleted
            End If
            ' As with the Begin form, the DataSet may still be serialized after this call returns,
            ' so it should stay untouched until the completion event fires.
            Me.InvokeAsync("UploadOrderPicked", New Object() {lngOrderNumber, dsOrderData}, Me.UploadOrderPickedOperationCompleted, userState)
        End Sub
        
        Private Sub OnUploadOrderPickedOperationCompleted(ByVal arg As Object)
            If (Not (Me.UploadOrderPickedCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Raised only when subscribed; otherwise the upload result and any exception are
                ' discarded.
                RaiseEvent UploadOrderPickedCompleted(Me, New UploadOrderPickedCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org//PCSWebServices/SearchCustomerByString", RequestNamespace:="http://tempuri.org//PCSWebServices", ResponseNamespace:="http://tempuri.org//PCSWebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function SearchCustomerByString(ByVal strSearch As String) As String
            ' The search text is sent as given. The serializer escapes XML characters, so a value
            ' such as A&B reaches the server as A&B. The reply is a single String whose layout is
            ' decided by the server.
            Dim results() As Object = Me.Invoke("SearchCustomerByString", New Object() {strSearch})
            ' A reply with no value becomes Nothing, not an empty string.
            Return CType(results(0),String)
        End Function
        
        '''<remarks/>
        Public Function BeginSearchCustomerByString(ByVal strSearch As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Collect the string with EndSearchCustomerByString; the callback alone does not
            ' receive it.
            Return Me.BeginInvoke("SearchCustomerByString", New Object() {strSearch}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Function EndSearchCustomerByString(ByVal asyncResult As System.IAsyncResult) As String
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),String)
        End Function
        
        '''<remarks/>
        Public Overloads Sub SearchCustomerByStringAsync(ByVal strSearch As String)
            ' Handy for one-off searches; overlapping searches with no user state cannot be
            ' matched to their queries.
            Me.SearchCustomerByStringAsync(strSearch, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub SearchCustomerByStringAsync(ByVal strSearch As String, ByVal userState As Object)
            If (Me.SearchCustomerByStringOperationCompleted Is Nothing) Then
                Me.SearchCustomerByStringOperationCompleted = AddressOf Me.OnSearchCustomerByStringOperationCompleted
            End If
            ' When a new search starts before the last one completes, both events still fire, so
            ' callers showing results should compare userState to drop stale replies.
            Me.InvokeAsync("SearchCustomerByString", New Object() {strSearch}, Me.SearchCustomerByStringOperationCompleted, userState)
        End Sub
        
        Private Sub OnSearchCustomerByStringOperationCompleted(ByVal arg As Object)
            If (Not (Me.SearchCustomerByStringCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent SearchCustomerByStringCompleted(Me, New SearchCustomerByStringCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org//PCSWebServices/InsertNewDelivery", RequestNamespace:="http://tempuri.org//PCSWebServices", ResponseNamespace:="http://tempuri.org//PCSWebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function InsertNewDelivery(ByVal strTruckRego As String, ByVal intOperatorCode As Integer, ByVal lngCustomerID As Long, ByVal strNote As String) As Long
            ' Four values go in this order: truck registration, operator code, customer ID, note.
            ' The Long returned is whatever the server sends back for the new delivery; this
            ' client attaches no meaning to particular values such as 0.
            Dim results() As Object = Me.Invoke("InsertNewDelivery", New Object() {strTruckRego, intOperatorCode, lngCustomerID, strNote})
            ' A missing value converts to 0 rather than raising an error.
            Return CType(results(0),Long)
        End Function
        
        '''<remarks/>
        Public Function BeginInsertNewDelivery(ByVal strTruckRego As String, ByVal intOperatorCode As Integer, ByVal lngCustomerID As Long, ByVal strNote As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' The four arguments are copied into the array in the same order as the synchronous
            ' method's parameters; changing that order would send values under the wrong element
            ' names or fail at serialization.
            Return Me.BeginInvoke("InsertNewDelivery", New Object() {strTruckRego, intOperatorCode, lngCustomerID, strNote}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Function EndInsertNewDelivery(ByVal asyncResult As System.IAsyncResult) As Long
            ' Rethrows any fault before converting the Long result.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),Long)
        End Function
        
        '''<remarks/>
        Public Overloads Sub InsertNewDeliveryAsync(ByVal strTruckRego As String, ByVal intOperatorCode As Integer, ByVal lngCustomerID As Long, ByVal strNote As String)
            ' Forwards with no user state, so handlers see UserState = Nothing.
            Me.InsertNewDeliveryAsync(strTruckRego, intOperatorCode, lngCustomerID, strNote, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub InsertNewDeliveryAsync(ByVal strTruckRego As String, ByVal intOperatorCode As Integer, ByVal lngCustomerID As Long, ByVal strNote As String, ByVal userState As Object)
            If (Me.InsertNewDeliveryOperationCompleted Is Nothing) Then
                Me.InsertNewDeliveryOperationCompleted = AddressOf Me.OnInsertNewDeliveryOperationCompleted
            End If
            ' Starts the insert without blocking; the new delivery's Long reaches handlers only
            ' through InsertNewDeliveryCompleted.
            Me.InvokeAsync("InsertNewDelivery", New Object() {strTruckRego, intOperatorCode, lngCustomerID, strNote}, Me.InsertNewDeliveryOperationCompleted, userState)
        End Sub
        
        Private Sub OnInsertNewDeliveryOperationCompleted(ByVal arg As Object)
            If (Not (Me.InsertNewDeliveryCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent InsertNewDeliveryCompleted(Me, New InsertNewDeliveryCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org//PCSWebServices/InsertNewGoodsReceived", RequestNamespace:="http://tempuri.org//PCSWebServices", ResponseNamespace:="http://tempuri.org//PCSWebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function InsertNewGoodsReceived(ByVal strOrderNo As String, ByVal strSupplier As String, ByVal strNote As String, ByVal intOperatorCode As Integer) As Long
            ' The array order must follow this method's parameter list, which puts the operator
            ' code last, unlike InsertNewDelivery. A mismatch fails at serialization where the
            ' types differ, but silently swaps values among the three strings, where they do not.
            Dim results() As Object = Me.Invoke("InsertNewGoodsReceived", New Object() {strOrderNo, strSupplier, strNote, intOperatorCode})
            ' As elsewhere, a missing value becomes 0.
            Return CType(results(0),Long)
        End Function
        
        '''<remarks/>
        Public Function BeginInsertNewGoodsReceived(ByVal strOrderNo As String, ByVal strSupplier As String, ByVal strNote As String, ByVal intOperatorCode As Integer, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' The Begin form copies the same four values in the same order; keep it in step with
            ' the synchronous signature when editing either.
            Return Me.BeginInvoke("InsertNewGoodsReceived", New Object() {strOrderNo, strSupplier, strNote, intOperatorCode}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Function EndInsertNewGoodsReceived(ByVal asyncResult As System.IAsyncResult) As Long
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),Long)
        End Function
        
        '''<remarks/>
        Public Overloads Sub InsertNewGoodsReceivedAsync(ByVal strOrderNo As String, ByVal strSupplier As String, ByVal strNote As String, ByVal intOperatorCode As Integer)
            Me.InsertNewGoodsReceivedAsync(strOrderNo, strSupplier, strNote, intOperatorCode, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub InsertNewGoodsReceivedAsync(ByVal strOrderNo As String, ByVal strSupplier As String, ByVal strNote As String, ByVal intOperatorCode As Integer, ByVal userState As Object)
            If (Me.InsertNewGoodsReceivedOperationCompleted Is Nothing) Then
                Me.InsertNewGoodsReceivedOperationCompleted = AddressOf Me.OnInsertNewGoodsReceivedOperationCompleted
            End If
            ' The completion handler below receives only the server's Long and the usual status
            ' fields; the order number and supplier are not echoed back.
            Me.InvokeAsync("InsertNewGoodsReceived", New Object() {strOrderNo, strSupplier, strNote, intOperatorCode}, Me.InsertNewGoodsReceivedOperationCompleted, userState)
        End Sub
        
        Private Sub OnInsertNewGoodsReceivedOperationCompleted(ByVal arg As Object)
            If (Not (Me.InsertNewGoodsReceivedCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent InsertNewGoodsReceivedCompleted(Me, New InsertNewGoodsReceivedCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org//PCSWebServices/InsertNewGoodsDespatched", RequestNamespace:="http://tempuri.org//PCSWebServices", ResponseNamespace:="http://tempuri.org//PCSWebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function InsertNewGoodsDespatched(ByVal strOrderNo As String, ByVal strCustomer As String, ByVal strNote As String, ByVal intOperatorCode As Integer) As Long
            ' The customer is sent here as a String, while InsertNewDelivery takes a Long customer
            ' ID. Callers must therefore supply whatever text form the server expects for this
            ' operation.
            Dim results() As Object = Me.Invoke("InsertNewGoodsDespatched", New Object() {strOrderNo, strCustomer, strNote, intOperatorCode})
            ' Returns the server's Long, or 0 when no value came back.
            Return CType(results(0),Long)
        End Function
        
        '''<remarks/>
        Public Function BeginInsertNewGoodsDespatched(ByVal strOrderNo As String, ByVal strCustomer As String, ByVal strNote As String, ByVal intOperatorCode As Integer, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Same argument order as the synchronous method: order number, customer, note,
            ' operator code.
            Return Me.BeginInvoke("InsertNewGoodsDespatched", New Object() {strOrderNo, strCustomer, strNote, intOperatorCode}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Function EndInsertNewGoodsDespatched(ByVal asyncResult As System.IAsyncResult) As Long
            Dim results() As Object = Me.EndInvoke(asyncResult)
            ' Any fault from the Begin call appears here.
            Return CType(results(0),Long)
        End Function
        
        '''<remarks/>
        Public Overloads Sub InsertNewGoodsDespatchedAsync(ByVal strOrderNo As String, ByVal strCustomer As String, ByVal strNote As String, ByVal intOperatorCode As Integer)
            Me.InsertNewGoodsDespatchedAsync(strOrderNo, strCustomer, strNote, intOperatorCode, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub InsertNewGoodsDespatchedAsync(ByVal strOrderNo As String, ByVal strCustomer As String, ByVal strNote As String, ByVal intOperatorCode As Integer, ByVal userState As Object)
            If (Me.InsertNewGoodsDespatchedOperationCompleted Is Nothing) Then
                Me.InsertNewGoodsDespatchedOperationCompleted = AddressOf Me.OnInsertNewGoodsDespatchedOperationCompleted
            End If
            ' Non-blocking start of the despatch insert; subscribe to
            ' InsertNewGoodsDespatchedCompleted before calling, or the outcome is lost.
            Me.InvokeAsync("InsertNewGoodsDespatched", New Object() {strOrderNo, strCustomer, strNote, intOperatorCode}, Me.InsertNewGoodsDespatchedOperationCompleted, userState)
        End Sub
        
        Private Sub OnInsertNewGoodsDespatchedOperationCompleted(ByVal arg As Object)
            If (Not (Me.InsertNewGoodsDespatchedCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent InsertNewGoodsDespatchedCompleted(Me, New InsertNewGoodsDespatchedCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org//PCSWebServices/InsertNewOrder", RequestNamespace:="http://tempuri.org//PCSWebServices", ResponseNamespace:="http://tempuri.org//PCSWebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function InsertNewOrder(ByVal dsOrder As System.Data.DataSet, ByVal lngCompanyID As Long) As Boolean
            ' The whole order travels as a DataSet, schema included, followed by the company ID.
            ' The Boolean answer is the server's, and a missing value reads as False.
            Dim results() As Object = Me.Invoke("InsertNewOrder", New Object() {dsOrder, lngCompanyID})
            ' An absent result and a reported failure both end up as False here.
            Return CType(results(0),Boolean)
        End Function
        
        '''<remarks/>
        Public Function BeginInsertNewOrder(ByVal dsOrder As System.Data.DataSet, ByVal lngCompanyID As Long, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' The DataSet may be read after this returns, so keep it unchanged until
            ' EndInsertNewOrder.
            Return Me.BeginInvoke("InsertNewOrder", New Object() {dsOrder, lngCompanyID}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Function EndInsertNewOrder(ByVal asyncResult As System.IAsyncResult) As Boolean
            Dim results() As Object = Me.EndInvoke(asyncResult)
            ' Rethrows faults from the Begin call before converting to Boolean.
            Return CType(results(0),Boolean)
        End Function
        
        '''<remarks/>
        Public Overloads Sub InsertNewOrderAsync(ByVal dsOrder As System.Data.DataSet, ByVal lngCompanyID As Long)
            Me.InsertNewOrderAsync(dsOrder, lngCompanyID, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub InsertNewOrderAsync(ByVal dsOrder As System.Data.DataSet, ByVal lngCompanyID As Long, ByVal userState As Object)
            If (Me.InsertNewOrderOperationCompleted Is Nothing) Then
                Me.InsertNewOrderOperationCompleted = AddressOf Me.OnInsertNewOrderOperationCompleted
            End If
            ' The event args later carry only the Boolean and status fields; keep a userState if
            ' the caller needs to know which DataSet was sent.
            Me.InvokeAsync("InsertNewOrder", New Object() {dsOrder, lngCompanyID}, Me.InsertNewOrderOperationCompleted, userState)
        End Sub
        
        Private Sub OnInsertNewOrderOperationCompleted(ByVal arg As Object)
            If (Not (Me.InsertNewOrderCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent InsertNewOrderCompleted(Me, New InsertNewOrderCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org//PCSWebServices/InsertNewOrderWithDate", RequestNamespace:="http://tempuri.org//PCSWebServices", ResponseNamespace:="http://tempuri.org//PCSWebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function InsertNewOrderWithDate(ByVal dtOrder As System.Data.DataTable, ByVal lngCustomerID As Long, ByVal dtDeliveryDate As Date) As OrderInsertDetails
            ' A DataTable can only be serialized when its TableName is set, otherwise
            ' serialization throws before anything is sent. The Date is written as an xs:dateTime:
            ' one with Kind Local carries the machine's UTC offset and one with Kind Unspecified
            ' carries none, so the server may read the same delivery date differently depending on
            ' how it was built.
            Dim results() As Object = Me.Invoke("InsertNewOrderWithDate", New Object() {dtOrder, lngCustomerID, dtDeliveryDate})
            ' The reply is deserialized into an OrderInsertDetails object; when the response
            ' carries no element, the cast yields Nothing, so check before reading its members.
            Return CType(results(0),OrderInsertDetails)
        End Function
        
        '''<remarks/>
        Public Function BeginInsertNewOrderWithDate(ByVal dtOrder As System.Data.DataTable, ByVal lngCustomerID As Long, ByVal dtDeliveryDate As Date, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Same three arguments in the same order; the DataTable and Date are captured now, but
            ' the table's rows are read only when the request is written.
            Return Me.BeginInvoke("InsertNewOrderWithDate", New Object() {dtOrder, lngCustomerID, dtDeliveryDate}, callback, asyncState)
        End Function
        
        '''<remarks/>
        Public Function EndInsertNewOrderWithDate(ByVal asyncResult As System.IAsyncResult) As OrderInsertDetails
            Dim results() As Object = Me.EndInvoke(asyncResult)
            ' Any fault from the Begin call is rethrown before the cast to OrderInsertDetails.
            Return CType(results(0),OrderInsertDetails)
        End Function
        
        '''<remarks/>
        Public Overloads Sub InsertNewOrderWithDateAsync(ByVal dtOrder As System.Data.DataTable, ByVal lngCustomerID As Long, ByVal dtDeliveryDate As Date)
            ' No user state is passed, so overlapping order inserts cannot be told apart in the
            ' handler.
            Me.InsertNewOrderWithDateAsync(dtOrder, lngCustomerID, dtDeliveryDate, Nothing)
        End Sub
        
        '''<remarks/>
        Public Overloads Sub InsertNewOrderWithDateAsync(ByVal dtOrder As System.Data.DataTable, ByVal lngCustomerID As Long, ByVal dtDeliveryDate As Date, ByVal userState As Object)
            If (Me.InsertNewOrderWithDateOperationCompleted Is Nothing) Then
                Me.InsertNewOrderWithDateOperationCompleted = AddressOf Me.OnInsertNewOrderWithDateOperationCompleted
            End If
            ' The OrderInsertDetails result reaches handlers only through
            ' InsertNewOrderWithDateCompleted.
            Me.InvokeAsync("InsertNewOrderWithDate", New Object() {dtOrder, lngCustomerID, dtDeliveryDate}, Me.InsertNewOrderWithDateOperationCompleted, userState)
        End Sub
        
        Private Sub OnInsertNewOrderWithDateOperationCompleted(ByVal arg As Object)
            If (Not (Me.InsertNewOrderWithDateCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Built only when a handler is subscribed; otherwise the insert details and any
                ' error are discarded.
                RaiseEvent InsertNewOrderWithDateCompleted(Me, New InsertNewOrderWithDateCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org//PCSWebServices/ExecuteSQLStatement", RequestNamespace:="http://tempuri.org//PCSWebServices", ResponseNamespace:="http://tempuri.org//PCSWebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function ExecuteSQLStatement(ByVal strSQL As String) As Boolean
            ' The statement text travels as one string element, escaped by the serializer. The
            ' Boolean returned is the server's answer, and it is raised as an exception instead
            ' when a fault occurs.
            Dim results() As Object = Me.Invoke("ExecuteSQLStatement", New Object() {strSQL})
            ' A missing value converts to False, the same as a reported failure.
            Return CType(results(0),Boolean)
        End Function
        
        '''<remarks/>
        Public Function BeginExecuteSQLStatement(ByVal strSQL As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Starts the same call without blocking; the returned IAsyncResult is the only handle
            ' to its outcome.
            Return Me.BeginInvoke("ExecuteSQLStatement", New Object() {strSQL}, callback, asyncState)
        End Function
        
    End Class
    
End Namespace
