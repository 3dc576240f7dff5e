' Wraps a remote SOAP web service for product stock lookups, product sync and gift card
' operations, and declares the data types that replies are read into. Each of the nine operations
' can be called three ways: a blocking call through Invoke, a Begin/End pair through BeginInvoke
' and EndInvoke, or an event-based call through InvokeAsync that later raises a Completed event.
' For the event-based path, each operation keeps one cached SendOrPostCallback field; the base
' class calls it when the reply arrives, and it wraps the raw results and raises the matching
' event. The data classes are property bags that XmlSerializer fills from the service's XML
' namespace. The completed-args classes hold the raw result array and rethrow any error or
' cancellation when Result is read.
Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace PCSWS
    
    Partial Public Class PCSWebServices
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Callback for the event-based sync call. It is created on the first
        ''' Sync_Products_DataTableAsync call and reused after that, so every pending call of this
        ''' operation shares one delegate instance.
        ''' </summary>
        Private Sync_Products_DataTableOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Cached completion callback for QueryProductAsync. It follows the same lazy, create-once
        ''' rule as the other OperationCompleted fields.
        ''' </summary>
        Private QueryProductOperationCompleted As System.Threading.SendOrPostCallback
        
        Private QueryProductsMultipleOperationCompleted As System.Threading.SendOrPostCallback
        
        Private QueryGiftCardByIDOperationCompleted As System.Threading.SendOrPostCallback
        
        Private QueryGiftCardByCodeOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Cached completion callback for ActivateGiftCardAsync. Each operation has its own field,
        ''' so the base class can send each reply to the handler that raises the right event.
        ''' </summary>
        Private ActivateGiftCardOperationCompleted As System.Threading.SendOrPostCallback
        
        Private ActivateGiftCardWithValueOperationCompleted As System.Threading.SendOrPostCallback
        
        Private DeductValueFromGiftCardOperationCompleted As System.Threading.SendOrPostCallback
        
        Private AddValueToGiftCardOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' The first argument is the SOAP action sent with the request. Literal use with Wrapped
        ''' style puts the parameters inside one element named after the operation, in the request
        ''' namespace, and reads the reply from the response namespace. If the service changes its
        ''' namespace or action, this attribute must change with it.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org//PCSWebServices/Sync_Products_DataTable", RequestNamespace:="http://tempuri.org//PCSWebServices", ResponseNamespace:="http://tempuri.org//PCSWebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function Sync_Products_DataTable(ByVal dt As System.Data.DataTable) As String
            ' Invoke looks up this method by the name string, serializes the argument array
            ' against its parameters by position, posts the request to the proxy's Url and returns
            ' the deserialized reply values. A SOAP fault or transport error surfaces as an
            ' exception here rather than as a return value. If the method is renamed without
            ' changing the string, the lookup breaks.
            Dim results() As Object = Me.Invoke("Sync_Products_DataTable", New Object() {dt})
            ' Slot 0 of the reply array is the operation's return value. CType on a missing or nil
            ' reply gives Nothing instead of throwing.
            Return CType(results(0),String)
        End Function
        
        ''' <summary>
        ''' Starts the same request without blocking. The callback runs on a worker thread when the
        ''' reply arrives, and asyncState comes back through the IAsyncResult so the caller can
        ''' match replies to requests.
        ''' </summary>
        Public Function BeginSync_Products_DataTable(ByVal dt As System.Data.DataTable, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("Sync_Products_DataTable", New Object() {dt}, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' Must be given the IAsyncResult from BeginSync_Products_DataTable. EndInvoke blocks until
        ''' the reply is in, and any fault or transport error from the call is thrown here.
        ''' </summary>
        Public Function EndSync_Products_DataTable(ByVal asyncResult As System.IAsyncResult) As String
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),String)
        End Function
        
        ''' <summary>
        ''' Convenience overload with no userState. Calls that pass no state cannot be told apart in
        ''' the Completed handler, and CancelAsync cannot pick one of them out.
        ''' </summary>
        Public Overloads Sub Sync_Products_DataTableAsync(ByVal dt As System.Data.DataTable)
            Me.Sync_Products_DataTableAsync(dt, Nothing)
        End Sub
        
        ''' <summary>
        ''' Event-based entry point. It returns at once, and the result is delivered only through
        ''' the Sync_Products_DataTableCompleted event.
        ''' </summary>
        Public Overloads Sub Sync_Products_DataTableAsync(ByVal dt As System.Data.DataTable, ByVal userState As Object)
            ' Binds the handler once per proxy instance, so repeated calls reuse the cached
            ' delegate instead of allocating a new one each time.
            If (Me.Sync_Products_DataTableOperationCompleted Is Nothing) Then
                Me.Sync_Products_DataTableOperationCompleted = AddressOf Me.OnSync_Products_DataTableOperationCompleted
            End If
            ' InvokeAsync records the calling synchronization context and sends the callback back
            ' to it. With a UI context, the Completed event therefore fires on the thread that
            ' started the call. The userState is the token the base class uses to track this
            ' pending call.
            Me.InvokeAsync("Sync_Products_DataTable", New Object() {dt}, Me.Sync_Products_DataTableOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' Receives the base class's InvokeCompletedEventArgs, which holds the results array
        ''' together with any error, the cancel flag and the userState from the call.
        ''' </summary>
        Private Sub OnSync_Products_DataTableOperationCompleted(ByVal arg As Object)
            ' Sync_Products_DataTableCompletedEvent is the hidden backing field Visual Basic
            ' creates for the event; it is Nothing when no handler is attached. In that case the
            ' reply, and any error it carries, are dropped without notice.
            If (Not (Me.Sync_Products_DataTableCompletedEvent) Is Nothing) Then
                ' The cast holds because InvokeAsync always passes this callback an
                ' InvokeCompletedEventArgs.
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The error is not thrown here. It travels inside the event args and is only
                ' rethrown when a handler reads the Result property.
                RaiseEvent Sync_Products_DataTableCompleted(Me, New Sync_Products_DataTableCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Same SOAP binding as the other operations, with a single product code as the only
        ''' request element.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org//PCSWebServices/QueryProduct", RequestNamespace:="http://tempuri.org//PCSWebServices", ResponseNamespace:="http://tempuri.org//PCSWebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function QueryProduct(ByVal strProductCode As String) As StockLevel
            ' The product code is the only argument. Its position in the array must match the
            ' parameter order of QueryProduct, because Invoke maps arguments by position.
            Dim results() As Object = Me.Invoke("QueryProduct", New Object() {strProductCode})
            ' The reply element is deserialized into a StockLevel. A nil reply yields Nothing, so
            ' callers must check for it before reading fields.
            Return CType(results(0),StockLevel)
        End Function
        
        ''' <summary>
        ''' Non-blocking start of the stock query; pair it with EndQueryProduct on the IAsyncResult
        ''' it returns.
        ''' </summary>
        Public Function BeginQueryProduct(ByVal strProductCode As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("QueryProduct", New Object() {strProductCode}, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' Blocks until the QueryProduct reply is in, then casts slot 0 the same way the blocking
        ''' call does.
        ''' </summary>
        Public Function EndQueryProduct(ByVal asyncResult As System.IAsyncResult) As StockLevel
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),StockLevel)
        End Function
        
        Public Overloads Sub QueryProductAsync(ByVal strProductCode As String)
            Me.QueryProductAsync(strProductCode, Nothing)
        End Sub
        
        ''' <summary>
        ''' Event-based stock query. The outcome arrives through QueryProductCompleted on the
        ''' captured context.
        ''' </summary>
        Public Overloads Sub QueryProductAsync(ByVal strProductCode As String, ByVal userState As Object)
            If (Me.QueryProductOperationCompleted Is Nothing) Then
                Me.QueryProductOperationCompleted = AddressOf Me.OnQueryProductOperationCompleted
            End If
            ' Uses the lazily bound QueryProductOperationCompleted callback, so every call of this
            ' operation goes through the same handler.
            Me.InvokeAsync("QueryProduct", New Object() {strProductCode}, Me.QueryProductOperationCompleted, userState)
        End Sub
        
        Private Sub OnQueryProductOperationCompleted(ByVal arg As Object)
            ' With no subscriber the reply is discarded, as in every other completion handler in
            ' this class.
            If (Not (Me.QueryProductCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent QueryProductCompleted(Me, New QueryProductCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Sends several product codes in one request instead of one QueryProduct call per code.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org//PCSWebServices/QueryProductsMultiple", RequestNamespace:="http://tempuri.org//PCSWebServices", ResponseNamespace:="http://tempuri.org//PCSWebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function QueryProductsMultiple(ByVal lstProductCodes() As String) As StockLevel()
            ' The whole string array is a single argument, so it is wrapped in a one-element
            ' object array. Passing the array directly would spread its items as separate
            ' parameters.
            Dim results() As Object = Me.Invoke("QueryProductsMultiple", New Object() {lstProductCodes})
            ' The reply is read as an array of StockLevel in the order the service returns it.
            ' This code does not check that the order or count matches the codes that were sent.
            Return CType(results(0),StockLevel())
        End Function
        
        ''' <summary>
        ''' Begin half of the batch query. The array reference is captured in the argument list, so
        ''' changing it before the request is serialized can change what is sent.
        ''' </summary>
        Public Function BeginQueryProductsMultiple(ByVal lstProductCodes() As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("QueryProductsMultiple", New Object() {lstProductCodes}, callback, asyncState)
        End Function
        
        Public Function EndQueryProductsMultiple(ByVal asyncResult As System.IAsyncResult) As StockLevel()
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),StockLevel())
        End Function
        
        Public Overloads Sub QueryProductsMultipleAsync(ByVal lstProductCodes() As String)
            Me.QueryProductsMultipleAsync(lstProductCodes, Nothing)
        End Sub
        
        ''' <summary>
        ''' Event-based batch query. The results arrive in QueryProductsMultipleCompleted under the
        ''' given userState.
        ''' </summary>
        Public Overloads Sub QueryProductsMultipleAsync(ByVal lstProductCodes() As String, ByVal userState As Object)
            If (Me.QueryProductsMultipleOperationCompleted Is Nothing) Then
                Me.QueryProductsMultipleOperationCompleted = AddressOf Me.OnQueryProductsMultipleOperationCompleted
            End If
            Me.InvokeAsync("QueryProductsMultiple", New Object() {lstProductCodes}, Me.QueryProductsMultipleOperationCompleted, userState)
        End Sub
        
        Private Sub OnQueryProductsMultipleOperationCompleted(ByVal arg As Object)
            ' The handler checks the backing field before building event args, so no args object
            ' is created when nothing is listening.
            If (Not (Me.QueryProductsMultipleCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent QueryProductsMultipleCompleted(Me, New QueryProductsMultipleCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' First of the gift card operations. Each of them takes an auth key string ahead of its
        ''' other arguments and returns the card's state as a RemoteGiftCard.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org//PCSWebServices/QueryGiftCardByID", RequestNamespace:="http://tempuri.org//PCSWebServices", ResponseNamespace:="http://tempuri.org//PCSWebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function QueryGiftCardByID(ByVal strAuthKey As String, ByVal intGiftCardID As Integer) As RemoteGiftCard
            ' Argument order is auth key, then card ID, matching the parameter order of
            ' QueryGiftCardByID. Swapping them would break the positional mapping.
            Dim results() As Object = Me.Invoke("QueryGiftCardByID", New Object() {strAuthKey, intGiftCardID})
            ' Returns the card as the service reports it. Whether an unknown ID comes back as
            ' Nothing or as a fault depends on the service, so callers should handle both.
            Return CType(results(0),RemoteGiftCard)
        End Function
        
        ''' <summary>
        ''' Non-blocking lookup by ID. Both the auth key and the ID are captured at the time of the
        ''' call.
        ''' </summary>
        Public Function BeginQueryGiftCardByID(ByVal strAuthKey As String, ByVal intGiftCardID As Integer, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("QueryGiftCardByID", New Object() {strAuthKey, intGiftCardID}, callback, asyncState)
        End Function
        
        Public Function EndQueryGiftCardByID(ByVal asyncResult As System.IAsyncResult) As RemoteGiftCard
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),RemoteGiftCard)
        End Function
        
        Public Overloads Sub QueryGiftCardByIDAsync(ByVal strAuthKey As String, ByVal intGiftCardID As Integer)
            Me.QueryGiftCardByIDAsync(strAuthKey, intGiftCardID, Nothing)
        End Sub
        
        ''' <summary>
        ''' Event-based lookup by ID. Supplying a distinct userState lets a handler match each reply
        ''' to its request when several lookups are pending.
        ''' </summary>
        Public Overloads Sub QueryGiftCardByIDAsync(ByVal strAuthKey As String, ByVal intGiftCardID As Integer, ByVal userState As Object)
            If (Me.QueryGiftCardByIDOperationCompleted Is Nothing) Then
                Me.QueryGiftCardByIDOperationCompleted = AddressOf Me.OnQueryGiftCardByIDOperationCompleted
            End If
            Me.InvokeAsync("QueryGiftCardByID", New Object() {strAuthKey, intGiftCardID}, Me.QueryGiftCardByIDOperationCompleted, userState)
        End Sub
        
        Private Sub OnQueryGiftCardByIDOperationCompleted(ByVal arg As Object)
            If (Not (Me.QueryGiftCardByIDCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent QueryGiftCardByIDCompleted(Me, New QueryGiftCardByIDCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Looks up a card by its code string instead of its numeric ID; the request and reply
        ''' shape is otherwise the same as QueryGiftCardByID.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org//PCSWebServices/QueryGiftCardByCode", RequestNamespace:="http://tempuri.org//PCSWebServices", ResponseNamespace:="http://tempuri.org//PCSWebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function QueryGiftCardByCode(ByVal strAuthKey As String, ByVal strCode As String) As RemoteGiftCard
            ' Auth key first, then the code, both sent as strings.
            Dim results() As Object = Me.Invoke("QueryGiftCardByCode", New Object() {strAuthKey, strCode})
            Return CType(results(0),RemoteGiftCard)
        End Function
        
        Public Function BeginQueryGiftCardByCode(ByVal strAuthKey As String, ByVal strCode As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("QueryGiftCardByCode", New Object() {strAuthKey, strCode}, callback, asyncState)
        End Function
        
        Public Function EndQueryGiftCardByCode(ByVal asyncResult As System.IAsyncResult) As RemoteGiftCard
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),RemoteGiftCard)
        End Function
        
        Public Overloads Sub QueryGiftCardByCodeAsync(ByVal strAuthKey As String, ByVal strCode As String)
            Me.QueryGiftCardByCodeAsync(strAuthKey, strCode, Nothing)
        End Sub
        
        ''' <summary>
        ''' Event-based lookup by code. The reply comes back through QueryGiftCardByCodeCompleted.
        ''' </summary>
        Public Overloads Sub QueryGiftCardByCodeAsync(ByVal strAuthKey As String, ByVal strCode As String, ByVal userState As Object)
            If (Me.QueryGiftCardByCodeOperationCompleted Is Nothing) Then
                Me.QueryGiftCardByCodeOperationCompleted = AddressOf Me.OnQueryGiftCardByCodeOperationCompleted
            End If
            Me.InvokeAsync("QueryGiftCardByCode", New Object() {strAuthKey, strCode}, Me.QueryGiftCardByCodeOperationCompleted, userState)
        End Sub
        
        Private Sub OnQueryGiftCardByCodeOperationCompleted(ByVal arg As Object)
            If (Not (Me.QueryGiftCardByCodeCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent QueryGiftCardByCodeCompleted(Me, New QueryGiftCardByCodeCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Sends the activation request for one card ID. The returned RemoteGiftCard reflects the
        ''' card's state as the service reports it after the call.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org//PCSWebServices/ActivateGiftCard", RequestNamespace:="http://tempuri.org//PCSWebServices", ResponseNamespace:="http://tempuri.org//PCSWebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function ActivateGiftCard(ByVal strAuthKey As String, ByVal intGiftCardID As Integer) As RemoteGiftCard
            ' Nothing on the client stops a second activation request for the same ID; handling
            ' that case is left to the service.
            Dim results() As Object = Me.Invoke("ActivateGiftCard", New Object() {strAuthKey, intGiftCardID})
            Return CType(results(0),RemoteGiftCard)
        End Function
        
        Public Function BeginActivateGiftCard(ByVal strAuthKey As String, ByVal intGiftCardID As Integer, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("ActivateGiftCard", New Object() {strAuthKey, intGiftCardID}, callback, asyncState)
        End Function
        
        Public Function EndActivateGiftCard(ByVal asyncResult As System.IAsyncResult) As RemoteGiftCard
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),RemoteGiftCard)
        End Function
        
        Public Overloads Sub ActivateGiftCardAsync(ByVal strAuthKey As String, ByVal intGiftCardID As Integer)
            Me.ActivateGiftCardAsync(strAuthKey, intGiftCardID, Nothing)
        End Sub
        
        ''' <summary>
        ''' Event-based activation. Unlike the query operations, this changes state on the server,
        ''' so cancelling it locally does not guarantee the change was not applied.
        ''' </summary>
        Public Overloads Sub ActivateGiftCardAsync(ByVal strAuthKey As String, ByVal intGiftCardID As Integer, ByVal userState As Object)
            If (Me.ActivateGiftCardOperationCompleted Is Nothing) Then
                Me.ActivateGiftCardOperationCompleted = AddressOf Me.OnActivateGiftCardOperationCompleted
            End If
            Me.InvokeAsync("ActivateGiftCard", New Object() {strAuthKey, intGiftCardID}, Me.ActivateGiftCardOperationCompleted, userState)
        End Sub
        
        Private Sub OnActivateGiftCardOperationCompleted(ByVal arg As Object)
            If (Not (Me.ActivateGiftCardCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent ActivateGiftCardCompleted(Me, New ActivateGiftCardCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Activation variant that also sends an amount. Decimal is serialized as an XML decimal,
        ''' which keeps exact cents. For example, 25.50 is sent as 25.50, not as a binary floating
        ''' value.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org//PCSWebServices/ActivateGiftCardWithValue", RequestNamespace:="http://tempuri.org//PCSWebServices", ResponseNamespace:="http://tempuri.org//PCSWebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function ActivateGiftCardWithValue(ByVal strAuthKey As String, ByVal intGiftCardID As Integer, ByVal decValue As Decimal) As RemoteGiftCard
            ' Three arguments, in order: auth key, card ID, value. The Decimal is boxed into the
            ' Object array.
            Dim results() As Object = Me.Invoke("ActivateGiftCardWithValue", New Object() {strAuthKey, intGiftCardID, decValue})
            Return CType(results(0),RemoteGiftCard)
        End Function
        
        Public Function BeginActivateGiftCardWithValue(ByVal strAuthKey As String, ByVal intGiftCardID As Integer, ByVal decValue As Decimal, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("ActivateGiftCardWithValue", New Object() {strAuthKey, intGiftCardID, decValue}, callback, asyncState)
        End Function
        
        Public Function EndActivateGiftCardWithValue(ByVal asyncResult As System.IAsyncResult) As RemoteGiftCard
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),RemoteGiftCard)
        End Function
        
        Public Overloads Sub ActivateGiftCardWithValueAsync(ByVal strAuthKey As String, ByVal intGiftCardID As Integer, ByVal decValue As Decimal)
            Me.ActivateGiftCardWithValueAsync(strAuthKey, intGiftCardID, decValue, Nothing)
        End Sub
        
        ''' <summary>
        ''' Event-based activation with value. No range check is made on the amount before it is
        ''' sent; zero and negative values go to the service as given.
        ''' </summary>
        Public Overloads Sub ActivateGiftCardWithValueAsync(ByVal strAuthKey As String, ByVal intGiftCardID As Integer, ByVal decValue As Decimal, ByVal userState As Object)
            If (Me.ActivateGiftCardWithValueOperationCompleted Is Nothing) Then
                Me.ActivateGiftCardWithValueOperationCompleted = AddressOf Me.OnActivateGiftCardWithValueOperationCompleted
            End If
            Me.InvokeAsync("ActivateGiftCardWithValue", New Object() {strAuthKey, intGiftCardID, decValue}, Me.ActivateGiftCardWithValueOperationCompleted, userState)
        End Sub
        
        Private Sub OnActivateGiftCardWithValueOperationCompleted(ByVal arg As Object)
            If (Not (Me.ActivateGiftCardWithValueCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent ActivateGiftCardWithValueCompleted(Me, New ActivateGiftCardWithValueCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Sends an amount to be taken off a card. The returned card carries the balance the
        ''' service reports, which callers should read instead of working it out locally.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org//PCSWebServices/DeductValueFromGiftCard", RequestNamespace:="http://tempuri.org//PCSWebServices", ResponseNamespace:="http://tempuri.org//PCSWebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function DeductValueFromGiftCard(ByVal strAuthKey As String, ByVal intGiftCardID As Integer, ByVal decAmount As Decimal) As RemoteGiftCard
            ' As with the other value operations, the amount is passed through unchanged, so any
            ' limit, such as not going below zero, is enforced only by the service.
            Dim results() As Object = Me.Invoke("DeductValueFromGiftCard", New Object() {strAuthKey, intGiftCardID, decAmount})
            Return CType(results(0),RemoteGiftCard)
        End Function
        
        Public Function BeginDeductValueFromGiftCard(ByVal strAuthKey As String, ByVal intGiftCardID As Integer, ByVal decAmount As Decimal, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("DeductValueFromGiftCard", New Object() {strAuthKey, intGiftCardID, decAmount}, callback, asyncState)
        End Function
        
        Public Function EndDeductValueFromGiftCard(ByVal asyncResult As System.IAsyncResult) As RemoteGiftCard
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),RemoteGiftCard)
        End Function
        
        Public Overloads Sub DeductValueFromGiftCardAsync(ByVal strAuthKey As String, ByVal intGiftCardID As Integer, ByVal decAmount As Decimal)
            Me.DeductValueFromGiftCardAsync(strAuthKey, intGiftCardID, decAmount, Nothing)
        End Sub
        
        ''' <summary>
        ''' Event-based deduction. If the reply is lost or cancelled locally, the balance on the
        ''' server may still have changed; querying the card again shows its actual state.
        ''' </summary>
        Public Overloads Sub DeductValueFromGiftCardAsync(ByVal strAuthKey As String, ByVal intGiftCardID As Integer, ByVal decAmount As Decimal, ByVal userState As Object)
            If (Me.DeductValueFromGiftCardOperationCompleted Is Nothing) Then
                Me.DeductValueFromGiftCardOperationCompleted = AddressOf Me.OnDeductValueFromGiftCardOperationCompleted
            End If
            Me.InvokeAsync("DeductValueFromGiftCard", New Object() {strAuthKey, intGiftCardID, decAmount}, Me.DeductValueFromGiftCardOperationCompleted, userState)
        End Sub
        
        Private Sub OnDeductValueFromGiftCardOperationCompleted(ByVal arg As Object)
            If (Not (Me.DeductValueFromGiftCardCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent DeductValueFromGiftCardCompleted(Me, New DeductValueFromGiftCardCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Sends an amount to be added to a card and returns the card state the service reports
        ''' afterwards.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org//PCSWebServices/AddValueToGiftCard", RequestNamespace:="http://tempuri.org//PCSWebServices", ResponseNamespace:="http://tempuri.org//PCSWebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function AddValueToGiftCard(ByVal strAuthKey As String, ByVal intGiftCardID As Integer, ByVal decAmount As Decimal) As RemoteGiftCard
            ' Argument order is auth key, card ID, amount, matching the parameter list of
            ' AddValueToGiftCard.
            Dim results() As Object = Me.Invoke("AddValueToGiftCard", New Object() {strAuthKey, intGiftCardID, decAmount})
            Return CType(results(0),RemoteGiftCard)
        End Function
        
        Public Function BeginAddValueToGiftCard(ByVal strAuthKey As String, ByVal intGiftCardID As Integer, ByVal decAmount As Decimal, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("AddValueToGiftCard", New Object() {strAuthKey, intGiftCardID, decAmount}, callback, asyncState)
        End Function
        
        Public Function EndAddValueToGiftCard(ByVal asyncResult As System.IAsyncResult) As RemoteGiftCard
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),RemoteGiftCard)
        End Function
        
        Public Overloads Sub AddValueToGiftCardAsync(ByVal strAuthKey As String, ByVal intGiftCardID As Integer, ByVal decAmount As Decimal)
            Me.AddValueToGiftCardAsync(strAuthKey, intGiftCardID, decAmount, Nothing)
        End Sub
        
        ''' <summary>
        ''' Event-based top-up. The result goes to AddValueToGiftCardCompleted on the context
        ''' captured when the call started.
        ''' </summary>
        Public Overloads Sub AddValueToGiftCardAsync(ByVal strAuthKey As String, ByVal intGiftCardID As Integer, ByVal decAmount As Decimal, ByVal userState As Object)
            If (Me.AddValueToGiftCardOperationCompleted Is Nothing) Then
                Me.AddValueToGiftCardOperationCompleted = AddressOf Me.OnAddValueToGiftCardOperationCompleted
            End If
            Me.InvokeAsync("AddValueToGiftCard", New Object() {strAuthKey, intGiftCardID, decAmount}, Me.AddValueToGiftCardOperationCompleted, userState)
        End Sub
        
        Private Sub OnAddValueToGiftCardOperationCompleted(ByVal arg As Object)
            If (Not (Me.AddValueToGiftCardCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent AddValueToGiftCardCompleted(Me, New AddValueToGiftCardCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' The base CancelAsync is not public, so this Shadows method exposes it. It cancels the
        ''' pending event-based call registered under the same userState, and that call's Completed
        ''' event then reports Cancelled.
        ''' </summary>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            MyBase.CancelAsync(userState)
        End Sub
        
        ''' <summary>
        ''' Returns True only for a URL whose host is localhost, compared without regard to case,
        ''' and whose port is 1024 or higher.
        ''' </summary>
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            ' A Nothing URL returns False before any parsing happens.
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            ' The System.Uri constructor throws UriFormatException for a relative or malformed
            ' string, so such input ends in an exception instead of a False result.
            Dim wsUri As System.Uri = New System.Uri(url)
            ' Example: a localhost URL on port 8080 gives True. The same host with no port uses
            ' the scheme default, 80 for http, and gives False, as does any other host on any
            ' port.
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            Return false
        End Function
        
        ''' <summary>
        ''' Raised by OnSync_Products_DataTableOperationCompleted for each finished event-based
        ''' call. Handlers read Error or Cancelled before Result, because Result rethrows on
        ''' failure.
        ''' </summary>
        Public Event Sync_Products_DataTableCompleted As Sync_Products_DataTableCompletedEventHandler
        
        ''' <summary>
        ''' Raised once per finished QueryProductAsync call, carrying the StockLevel reply or the
        ''' error.
        ''' </summary>
        Public Event QueryProductCompleted As QueryProductCompletedEventHandler
        
        Public Event QueryProductsMultipleCompleted As QueryProductsMultipleCompletedEventHandler
        
        ''' <summary>
        ''' Raised for QueryGiftCardByIDAsync replies; the userState passed to the call is returned
        ''' in the event args.
        ''' </summary>
        Public Event QueryGiftCardByIDCompleted As QueryGiftCardByIDCompletedEventHandler
        
        Public Event QueryGiftCardByCodeCompleted As QueryGiftCardByCodeCompletedEventHandler
        
        Public Event ActivateGiftCardCompleted As ActivateGiftCardCompletedEventHandler
        
        Public Event ActivateGiftCardWithValueCompleted As ActivateGiftCardWithValueCompletedEventHandler
        
        ''' <summary>
        ''' Raised when a DeductValueFromGiftCardAsync call finishes, whether it succeeded, failed
        ''' or was cancelled.
        ''' </summary>
        Public Event DeductValueFromGiftCardCompleted As DeductValueFromGiftCardCompletedEventHandler
        
        Public Event AddValueToGiftCardCompleted As AddValueToGiftCardCompletedEventHandler
    End Class
    
    ''' <summary>
    ''' Serializable allows binary serialization of the private fields. XmlType places the type in
    ''' the service's namespace, so XmlSerializer matches the reply elements by property name in
    ''' that namespace.
    ''' </summary>
    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.4084.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://tempuri.org//PCSWebServices")>  _
    Public Class OrderInsertDetails
        
        ''' <summary>
        ''' Boolean defaults to False, so an instance built without a reply reads as not successful.
        ''' </summary>
        Private successField As Boolean
        
        Private orderIDField As Long
        
        Private pONumberField As String
        
        ''' <summary>
        ''' Date defaults to Date.MinValue when the element is absent from the XML.
        ''' </summary>
        Private orderedDateField As Date
        
        Private deliverDateField As Date
        
        Public Property Success() As Boolean
            Get
                Return Me.successField
            End Get
            Set
                Me.successField = value
            End Set
        End Property
        
        ''' <summary>
        ''' Long, so IDs beyond the Integer range survive the round trip.
        ''' </summary>
        Public Property OrderID() As Long
            Get
                Return Me.orderIDField
            End Get
            Set
                Me.orderIDField = value
            End Set
        End Property
        
        ''' <summary>
        ''' String property that stays Nothing when the element is missing.
        ''' </summary>
        Public Property PONumber() As String
            Get
                Return Me.pONumberField
            End Get
            Set
                Me.pONumberField = value
            End Set
        End Property
        
        Public Property OrderedDate() As Date
            Get
                Return Me.orderedDateField
            End Get
            Set
                Me.orderedDateField = value
            End Set
        End Property
        
        Public Property DeliverDate() As Date
            Get
                Return Me.deliverDateField
            End Get
            Set
                Me.deliverDateField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Card state as the gift card operations return it. Every operation returns a fresh instance,
    ''' so a held instance does not track later changes on the server.
    ''' </summary>
    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.4084.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://tempuri.org//PCSWebServices")>  _
    Public Class RemoteGiftCard
        
        ''' <summary>
        ''' Numeric ID, the same value the ID-based operations take as intGiftCardID.
        ''' </summary>
        Private giftCardIDField As Integer
        
        Private codeField As String
        
        Private createdField As Date
        
        ''' <summary>
        ''' Stays at Date.MinValue when the reply has no activation date, which is the only way this
        ''' type can show that a date is absent.
        ''' </summary>
        Private activatedField As Date
        
        ''' <summary>
        ''' InitialValue and CurrentValue are separate, so the amount the card started with can be
        ''' compared with its current balance without another request.
        ''' </summary>
        Private initialValueField As Decimal
        
        Private currentValueField As Decimal
        
        ''' <summary>
        ''' Independent of Activated; the two are stored separately and are not checked against each
        ''' other.
        ''' </summary>
        Private activeField As Boolean
        
        Private isVariableField As Boolean
        
        Public Property GiftCardID() As Integer
            Get
                Return Me.giftCardIDField
            End Get
            Set
                Me.giftCardIDField = value
            End Set
        End Property
        
        ''' <summary>
        ''' The code string that QueryGiftCardByCode looks up by.
        ''' </summary>
        Public Property Code() As String
            Get
                Return Me.codeField
            End Get
            Set
                Me.codeField = value
            End Set
        End Property
        
        Public Property Created() As Date
            Get
                Return Me.createdField
            End Get
            Set
                Me.createdField = value
            End Set
        End Property
        
        Public Property Activated() As Date
            Get
                Return Me.activatedField
            End Get
            Set
                Me.activatedField = value
            End Set
        End Property
        
        Public Property InitialValue() As Decimal
            Get
                Return Me.initialValueField
            End Get
            Set
                Me.initialValueField = value
            End Set
        End Property
        
        ''' <summary>
        ''' The balance after the operation that returned this instance, as the service reports it.
        ''' </summary>
        Public Property CurrentValue() As Decimal
            Get
                Return Me.currentValueField
            End Get
            Set
                Me.currentValueField = value
            End Set
        End Property
        
        Public Property Active() As Boolean
            Get
                Return Me.activeField
            End Get
            Set
                Me.activeField = value
            End Set
        End Property
        
        Public Property IsVariable() As Boolean
            Get
                Return Me.isVariableField
            End Get
            Set
                Me.isVariableField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' One product's stock and pricing as returned by QueryProduct and QueryProductsMultiple. The
    ''' setters store values as given, with no checks between the related fields.
    ''' </summary>
    <System.SerializableAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "4.8.4084.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Xml.Serialization.XmlTypeAttribute([Namespace]:="http://tempuri.org//PCSWebServices")>  _
    Public Class StockLevel
        
        Private productCodeField As String
        
        Private descriptionField As String
        
        ''' <summary>
        ''' Together with Quantity and Weight, this shows which kind of amount is measured, but
        ''' nothing here checks that the two agree.
        ''' </summary>
        Private weightBasedField As Boolean
        
        ''' <summary>
        ''' The ex-tax and inc-tax prices are both stored as sent. Neither is derived from the
        ''' other, even when Taxable is False.
        ''' </summary>
        Private priceExTaxField As Decimal
        
        Private priceIncTaxField As Decimal
        
        Private costField As Decimal
        
        Private taxableField As Boolean
        
        ''' <summary>
        ''' Decimal, so fractional quantities are kept exactly.
        ''' </summary>
        Private quantityField As Decimal
        
        Private weightField As Decimal
        
        ''' <summary>
        ''' The same code string the caller sends to QueryProduct.
        ''' </summary>
        Public Property ProductCode() As String
            Get
                Return Me.productCodeField
            End Get
            Set
                Me.productCodeField = value
            End Set
        End Property
        
        Public Property Description() As String
            Get
                Return Me.descriptionField
            End Get
            Set
                Me.descriptionField = value
            End Set
        End Property
        
        Public Property WeightBased() As Boolean
            Get
                Return Me.weightBasedField
            End Get
            Set
                Me.weightBasedField = value
            End Set
        End Property
        
        Public Property PriceExTax() As Decimal
            Get
                Return Me.priceExTaxField
            End Get
            Set
                Me.priceExTaxField = value
            End Set
        End Property
        
        Public Property PriceIncTax() As Decimal
            Get
                Return Me.priceIncTaxField
            End Get
            Set
                Me.priceIncTaxField = value
            End Set
        End Property
        
        Public Property Cost() As Decimal
            Get
                Return Me.costField
            End Get
            Set
                Me.costField = value
            End Set
        End Property
        
        Public Property Taxable() As Boolean
            Get
                Return Me.taxableField
            End Get
            Set
                Me.taxableField = value
            End Set
        End Property
        
        Public Property Quantity() As Decimal
            Get
                Return Me.quantityField
            End Get
            Set
                Me.quantityField = value
            End Set
        End Property
        
        Public Property Weight() As Decimal
            Get
                Return Me.weightField
            End Get
            Set
                Me.weightField = value
            End Set
        End Property
    End Class
    
    ''' <summary>
    ''' Carries the result of an event-based call that returns a string. It keeps the raw results
    ''' array from InvokeCompletedEventArgs and gives it out through Result.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class AboutCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Raw reply values. Slot 0 is the return value.
        ''' </summary>
        Private results() As Object
        
        ''' <summary>
        ''' Friend, so only code in this assembly can build one. The exception, cancel flag and
        ''' userState go to AsyncCompletedEventArgs, which exposes them as Error, Cancelled and
        ''' UserState.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As String
            Get
                ' Throws InvalidOperationException if the call was cancelled, or a
                ' TargetInvocationException wrapping Error if it failed. Result can therefore only
                ' be read on success.
                Me.RaiseExceptionIfNecessary
                ' Reached only after the check above passes; slot 0 is cast to String and is
                ' Nothing if the reply held none.
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Same pattern as the string args class, for an operation that returns a Date.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class GetDateTimeCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' Reading Result rethrows on error or cancellation before the unboxing below happens.
        ''' </summary>
        Public ReadOnly Property Result() As Date
            Get
                Me.RaiseExceptionIfNecessary
                ' Unboxes slot 0 to Date. CType of Nothing here gives Date.MinValue instead of
                ' throwing.
                Return CType(Me.results(0),Date)
            End Get
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class GradeMSACarcasseDataCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        ''' <summary>
        ''' Stores the result array as given, without copying it, and sends the status values to the
        ''' base class.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' Rethrows on failure, then returns slot 0 as a String.
        ''' </summary>
        Public ReadOnly Property Result() As String
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Args for an operation that returns a Long, following the same pattern as the classes above.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class GetLotIDFromKillNumberCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        ''' <summary>
        ''' Reading Result always goes through the error and cancellation check first, as in the
        ''' other args classes.
        ''' </summary>
        Public ReadOnly Property Result() As Long
            Get
                Me.RaiseExceptionIfNecessary
                ' Unboxes slot 0 to Long; a Nothing slot converts to 0, which a caller cannot tell
                ' apart from a real zero.
                Return CType(Me.results(0),Long)
            End Get
        End Property
    End Class
    
End Namespace
