' Client-side calls to a SOAP web service. Remote operations are exposed as a blocking method on
' Invoke, a Begin/End pair on BeginInvoke and EndInvoke, and Async overloads on InvokeAsync that
' report back through a Completed event. The base protocol class serializes the argument array by
' position, posts it, and returns the reply as an object array whose element 0 is the return
' value. Each Async form creates its completion delegate on first use and keeps it in a field.
' That delegate's handler turns the base class's InvokeCompletedEventArgs into the arguments
' raised to subscribers. The base class finds each operation's SOAP attribute by method name, so
' the name strings must match the attributed method names.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Data
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace PCSWS
    
    Partial Public Class PCSWebServices
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Passes Nothing as userState, so a completion started from this overload carries no
        ''' caller token to tell it apart from other pending calls in the handler.
        ''' </summary>
        Public Overloads Sub InsertBoningRoomTransactionLimitedAsync(ByVal strProductCode As String, ByVal lngProductEAN As Long, ByVal strGradeCode As String, ByVal blnFresh As Boolean, ByVal strPackageCode As String, ByVal intPieces As Integer, ByVal sngWeight As Single, ByVal blnExport As Boolean, ByVal blnCarton As Boolean, ByVal intOperator As Integer)
            Me.InsertBoningRoomTransactionLimitedAsync(strProductCode, lngProductEAN, strGradeCode, blnFresh, strPackageCode, intPieces, sngWeight, blnExport, blnCarton, intOperator, Nothing)
        End Sub
        
        ''' <summary>
        ''' The array is matched by position to the operation's parameters. Swapping intPieces and
        ''' intOperator, which are both Integer, would still compile and would send each value under
        ''' the other's element.
        ''' </summary>
        Public Overloads Sub InsertBoningRoomTransactionLimitedAsync(ByVal strProductCode As String, ByVal lngProductEAN As Long, ByVal strGradeCode As String, ByVal blnFresh As Boolean, ByVal strPackageCode As String, ByVal intPieces As Integer, ByVal sngWeight As Single, ByVal blnExport As Boolean, ByVal blnCarton As Boolean, ByVal intOperator As Integer, ByVal userState As Object)
            ' The completion delegate is built only on the first asynchronous call and then
            ' reused. InvokeAsync calls back whatever this field holds when the call finishes.
            If (Me.InsertBoningRoomTransactionLimitedOperationCompleted Is Nothing) Then
                Me.InsertBoningRoomTransactionLimitedOperationCompleted = AddressOf Me.OnInsertBoningRoomTransactionLimitedOperationCompleted
            End If
            ' Returns at once without waiting for the reply. Failures are not thrown here; they
            ' arrive later in the Error property of the raised event's arguments.
            Me.InvokeAsync("InsertBoningRoomTransactionLimited", New Object() {strProductCode, lngProductEAN, strGradeCode, blnFresh, strPackageCode, intPieces, sngWeight, blnExport, blnCarton, intOperator}, Me.InsertBoningRoomTransactionLimitedOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' The base class calls this when the asynchronous call finishes, passing an
        ''' InvokeCompletedEventArgs as arg.
        ''' </summary>
        Private Sub OnInsertBoningRoomTransactionLimitedOperationCompleted(ByVal arg As Object)
            ' If nothing is subscribed to the Completed event, the reply is dropped, including any
            ' Error, and no event arguments are built.
            If (Not (Me.InsertBoningRoomTransactionLimitedCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Results, Error, Cancelled and UserState pass through unchanged, so the
                ' subscriber sees exactly what the base class reported.
                RaiseEvent InsertBoningRoomTransactionLimitedCompleted(Me, New InsertBoningRoomTransactionLimitedCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' The action and the request and response namespaces must match the service description
        ''' exactly. With Literal use and Wrapped style, parameters become child elements of a body
        ''' element named after the method, so parameter names are part of the message. For this
        ''' operation the wrapper element is empty.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org//PCSWebServices/ProcessGoodsReceived", RequestNamespace:="http://tempuri.org//PCSWebServices", ResponseNamespace:="http://tempuri.org//PCSWebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Sub ProcessGoodsReceived()
            ' New Object(-1) {} is a zero-length array (upper bound -1), because the operation
            ' takes no arguments. The call blocks until the reply arrives, and a SOAP fault from
            ' the service is thrown here as an exception.
            Me.Invoke("ProcessGoodsReceived", New Object(-1) {})
        End Sub
        
        ''' <summary>
        ''' Starts the same request without blocking. The returned IAsyncResult must be handed to
        ''' EndProcessGoodsReceived, which is where any failure is thrown.
        ''' </summary>
        Public Function BeginProcessGoodsReceived(ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("ProcessGoodsReceived", New Object(-1) {}, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' Blocks until the matching BeginProcessGoodsReceived call finishes. Nothing is returned
        ''' because the operation has no result value.
        ''' </summary>
        Public Sub EndProcessGoodsReceived(ByVal asyncResult As System.IAsyncResult)
            Me.EndInvoke(asyncResult)
        End Sub
        
        ''' <summary>
        ''' Omits userState, so the completion event carries Nothing as its UserState.
        ''' </summary>
        Public Overloads Sub ProcessGoodsReceivedAsync()
            Me.ProcessGoodsReceivedAsync(Nothing)
        End Sub
        
        ''' <summary>
        ''' Creates the completion delegate only if the field is still empty, then hands it to
        ''' InvokeAsync with the caller's token.
        ''' </summary>
        Public Overloads Sub ProcessGoodsReceivedAsync(ByVal userState As Object)
            If (Me.ProcessGoodsReceivedOperationCompleted Is Nothing) Then
                Me.ProcessGoodsReceivedOperationCompleted = AddressOf Me.OnProcessGoodsReceivedOperationCompleted
            End If
            Me.InvokeAsync("ProcessGoodsReceived", New Object(-1) {}, Me.ProcessGoodsReceivedOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' The operation returns nothing, so the event uses plain AsyncCompletedEventArgs with only
        ''' Error, Cancelled and UserState. Results is not read.
        ''' </summary>
        Private Sub OnProcessGoodsReceivedOperationCompleted(ByVal arg As Object)
            If (Not (Me.ProcessGoodsReceivedCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' An Error or Cancelled flag reaches subscribers only through these arguments;
                ' nothing is thrown on this path.
                RaiseEvent ProcessGoodsReceivedCompleted(Me, New System.ComponentModel.AsyncCompletedEventArgs(invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Same shape as ProcessGoodsReceived. Only the action string and the operation name
        ''' differ, so when copying this pattern, change the attribute and all the name strings
        ''' together.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org//PCSWebServices/ProcessGoodsDespatched", RequestNamespace:="http://tempuri.org//PCSWebServices", ResponseNamespace:="http://tempuri.org//PCSWebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Sub ProcessGoodsDespatched()
            ' The string must equal this method's name, because the base class looks up the
            ' attribute above by that name. A mismatch shows up only at run time.
            Me.Invoke("ProcessGoodsDespatched", New Object(-1) {})
        End Sub
        
        ''' <summary>
        ''' callback runs when the reply arrives. asyncState comes back as the IAsyncResult's
        ''' AsyncState for the caller's own use.
        ''' </summary>
        Public Function BeginProcessGoodsDespatched(ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("ProcessGoodsDespatched", New Object(-1) {}, callback, asyncState)
        End Function
        
        ''' <summary>
        ''' EndInvoke rethrows any exception from the call, so this is where a fault surfaces on the
        ''' Begin/End path.
        ''' </summary>
        Public Sub EndProcessGoodsDespatched(ByVal asyncResult As System.IAsyncResult)
            Me.EndInvoke(asyncResult)
        End Sub
        
        Public Overloads Sub ProcessGoodsDespatchedAsync()
            ' Calls the two-argument overload with Nothing as userState.
            Me.ProcessGoodsDespatchedAsync(Nothing)
        End Sub
        
        Public Overloads Sub ProcessGoodsDespatchedAsync(ByVal userState As Object)
            ' Lazily creates the completion delegate, which is then reused by every later call
            ' through this overload.
            If (Me.ProcessGoodsDespatchedOperationCompleted Is Nothing) Then
                Me.ProcessGoodsDespatchedOperationCompleted = AddressOf Me.OnProcessGoodsDespatchedOperationCompleted
            End If
            ' Sends the empty argument array, matching the parameterless operation.
            Me.InvokeAsync("ProcessGoodsDespatched", New Object(-1) {}, Me.ProcessGoodsDespatchedOperationCompleted, userState)
        End Sub
        
        Private Sub OnProcessGoodsDespatchedOperationCompleted(ByVal arg As Object)
            ' Checks the event's backing field, so no work is done when there are no handlers.
            If (Not (Me.ProcessGoodsDespatchedCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' There is no return value, so AsyncCompletedEventArgs carries only the status and
                ' the caller's token.
                RaiseEvent ProcessGoodsDespatchedCompleted(Me, New System.ComponentModel.AsyncCompletedEventArgs(invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' A third parameterless operation with the same Literal, Wrapped binding. Its request body
        ''' is just the empty wrapper element.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org//PCSWebServices/ProcessSubOperation", RequestNamespace:="http://tempuri.org//PCSWebServices", ResponseNamespace:="http://tempuri.org//PCSWebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Sub ProcessSubOperation()
            ' Blocks until the service answers. Only success or an exception comes back, since no
            ' result is read from the reply.
            Me.Invoke("ProcessSubOperation", New Object(-1) {})
        End Sub
        
        Public Function BeginProcessSubOperation(ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' The empty argument array must match the blocking method's parameter list, which here
            ' is zero parameters.
            Return Me.BeginInvoke("ProcessSubOperation", New Object(-1) {}, callback, asyncState)
        End Function
        
        Public Sub EndProcessSubOperation(ByVal asyncResult As System.IAsyncResult)
            ' Must receive the IAsyncResult returned by BeginProcessSubOperation. Any error from
            ' the call is raised here.
            Me.EndInvoke(asyncResult)
        End Sub
        
        Public Overloads Sub ProcessSubOperationAsync()
            ' Delegates to the overload below with no userState.
            Me.ProcessSubOperationAsync(Nothing)
        End Sub
        
        Public Overloads Sub ProcessSubOperationAsync(ByVal userState As Object)
            ' The delegate is cached in a field so repeated asynchronous calls share one callback.
            If (Me.ProcessSubOperationOperationCompleted Is Nothing) Then
                Me.ProcessSubOperationOperationCompleted = AddressOf Me.OnProcessSubOperationOperationCompleted
            End If
            ' The request starts and control returns at once. The result is reported through
            ' OnProcessSubOperationOperationCompleted.
            Me.InvokeAsync("ProcessSubOperation", New Object(-1) {}, Me.ProcessSubOperationOperationCompleted, userState)
        End Sub
        
        Private Sub OnProcessSubOperationOperationCompleted(ByVal arg As Object)
            ' Skips raising the event when no handler is attached, which silently discards any
            ' error.
            If (Not (Me.ProcessSubOperationCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Wraps the outcome in AsyncCompletedEventArgs because the operation yields no
                ' data.
                RaiseEvent ProcessSubOperationCompleted(Me, New System.ComponentModel.AsyncCompletedEventArgs(invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Sends two values: a Long and an Integer. Under Wrapped style they travel as child
        ''' elements named lngOrderID and intQTYPrint, so renaming either parameter changes the
        ''' request.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org//PCSWebServices/SMSPrintCustomerOrderDetails", RequestNamespace:="http://tempuri.org//PCSWebServices", ResponseNamespace:="http://tempuri.org//PCSWebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Sub SMSPrintCustomerOrderDetails(ByVal lngOrderID As Long, ByVal intQTYPrint As Integer)
            ' For example, SMSPrintCustomerOrderDetails(5001, 3) sends the array {5001L, 3},
            ' serialized as lngOrderID then intQTYPrint. The operation returns nothing.
            Me.Invoke("SMSPrintCustomerOrderDetails", New Object() {lngOrderID, intQTYPrint})
        End Sub
        
        Public Function BeginSMSPrintCustomerOrderDetails(ByVal lngOrderID As Long, ByVal intQTYPrint As Integer, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' callback and asyncState follow the operation's arguments. Only the first two values
            ' go into the request array.
            Return Me.BeginInvoke("SMSPrintCustomerOrderDetails", New Object() {lngOrderID, intQTYPrint}, callback, asyncState)
        End Function
        
        Public Sub EndSMSPrintCustomerOrderDetails(ByVal asyncResult As System.IAsyncResult)
            ' Only completes the call and rethrows any failure; there is no value to return.
            Me.EndInvoke(asyncResult)
        End Sub
        
        Public Overloads Sub SMSPrintCustomerOrderDetailsAsync(ByVal lngOrderID As Long, ByVal intQTYPrint As Integer)
            ' Forwards both arguments with Nothing as userState.
            Me.SMSPrintCustomerOrderDetailsAsync(lngOrderID, intQTYPrint, Nothing)
        End Sub
        
        Public Overloads Sub SMSPrintCustomerOrderDetailsAsync(ByVal lngOrderID As Long, ByVal intQTYPrint As Integer, ByVal userState As Object)
            ' Builds the completion delegate once and reuses it for later printing calls.
            If (Me.SMSPrintCustomerOrderDetailsOperationCompleted Is Nothing) Then
                Me.SMSPrintCustomerOrderDetailsOperationCompleted = AddressOf Me.OnSMSPrintCustomerOrderDetailsOperationCompleted
            End If
            ' The argument array keeps the same order as the blocking form, order ID first.
            Me.InvokeAsync("SMSPrintCustomerOrderDetails", New Object() {lngOrderID, intQTYPrint}, Me.SMSPrintCustomerOrderDetailsOperationCompleted, userState)
        End Sub
        
        Private Sub OnSMSPrintCustomerOrderDetailsOperationCompleted(ByVal arg As Object)
            ' When no handler is attached, the outcome is discarded.
            If (Not (Me.SMSPrintCustomerOrderDetailsCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The operation returns nothing, so only status and the caller's token are raised.
                RaiseEvent SMSPrintCustomerOrderDetailsCompleted(Me, New System.ComponentModel.AsyncCompletedEventArgs(invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Takes one string and returns a DataSet read from the reply.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org//PCSWebServices/CheckNLISExceptions", RequestNamespace:="http://tempuri.org//PCSWebServices", ResponseNamespace:="http://tempuri.org//PCSWebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function CheckNLISExceptions(ByVal strRFID As String) As System.Data.DataSet
            ' results holds the reply values in order. A function operation puts its return value
            ' at index 0.
            Dim results() As Object = Me.Invoke("CheckNLISExceptions", New Object() {strRFID})
            ' CType throws InvalidCastException if the reply deserializes to something other than
            ' a DataSet. A Nothing result stays Nothing, so callers should check before reading
            ' tables.
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        Public Function BeginCheckNLISExceptions(ByVal strRFID As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' The string is the only request value. callback and asyncState only steer completion.
            Return Me.BeginInvoke("CheckNLISExceptions", New Object() {strRFID}, callback, asyncState)
        End Function
        
        Public Function EndCheckNLISExceptions(ByVal asyncResult As System.IAsyncResult) As System.Data.DataSet
            ' EndInvoke rethrows a failure before the cast below is reached.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            ' The cast is the same as in the blocking form, with the same Nothing and mismatch
            ' behaviour.
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        Public Overloads Sub CheckNLISExceptionsAsync(ByVal strRFID As String)
            ' Supplies Nothing as userState.
            Me.CheckNLISExceptionsAsync(strRFID, Nothing)
        End Sub
        
        Public Overloads Sub CheckNLISExceptionsAsync(ByVal strRFID As String, ByVal userState As Object)
            ' Caches the completion delegate on first use.
            If (Me.CheckNLISExceptionsOperationCompleted Is Nothing) Then
                Me.CheckNLISExceptionsOperationCompleted = AddressOf Me.OnCheckNLISExceptionsOperationCompleted
            End If
            ' The DataSet does not appear here. It reaches subscribers later, inside the raised
            ' event's arguments.
            Me.InvokeAsync("CheckNLISExceptions", New Object() {strRFID}, Me.CheckNLISExceptionsOperationCompleted, userState)
        End Sub
        
        Private Sub OnCheckNLISExceptionsOperationCompleted(ByVal arg As Object)
            ' No subscribers means the returned DataSet is never surfaced.
            If (Not (Me.CheckNLISExceptionsCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The raw Results array is handed over uncast, so the DataSet conversion is left
                ' to the event argument type rather than done here.
                RaiseEvent CheckNLISExceptionsCompleted(Me, New CheckNLISExceptionsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' The return type is Object, so the reply value is passed back exactly as the serializer
        ''' produced it, with no cast. sngWeight and sngCount travel as single-precision values.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org//PCSWebServices/UpdateProductLevelCount", RequestNamespace:="http://tempuri.org//PCSWebServices", ResponseNamespace:="http://tempuri.org//PCSWebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function UpdateProductLevelCount(ByVal strProductCode As String, ByVal sngWeight As Single, ByVal sngCount As Single) As Object
            ' For example, ("P100", 12.5, 4) becomes {"P100", 12.5F, 4.0F}, in that order.
            ' Swapping the two Single arguments would compile and would send each value under the
            ' other's element.
            Dim results() As Object = Me.Invoke("UpdateProductLevelCount", New Object() {strProductCode, sngWeight, sngCount})
            ' Returns element 0 uncast. Callers must convert it themselves and be ready for
            ' Nothing.
            Return results(0)
        End Function
        
        Public Function BeginUpdateProductLevelCount(ByVal strProductCode As String, ByVal sngWeight As Single, ByVal sngCount As Single, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Same three values as the blocking form, followed by the completion callback and
            ' state.
            Return Me.BeginInvoke("UpdateProductLevelCount", New Object() {strProductCode, sngWeight, sngCount}, callback, asyncState)
        End Function
        
        Public Function EndUpdateProductLevelCount(ByVal asyncResult As System.IAsyncResult) As Object
            ' Failures surface here from EndInvoke before element 0 is read.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            ' As in the blocking form, the value comes back uncast as Object.
            Return results(0)
        End Function
        
        Public Overloads Sub UpdateProductLevelCountAsync(ByVal strProductCode As String, ByVal sngWeight As Single, ByVal sngCount As Single)
            ' Forwards to the four-argument overload with no userState.
            Me.UpdateProductLevelCountAsync(strProductCode, sngWeight, sngCount, Nothing)
        End Sub
        
        Public Overloads Sub UpdateProductLevelCountAsync(ByVal strProductCode As String, ByVal sngWeight As Single, ByVal sngCount As Single, ByVal userState As Object)
            ' Creates the shared completion delegate only when none exists yet.
            If (Me.UpdateProductLevelCountOperationCompleted Is Nothing) Then
                Me.UpdateProductLevelCountOperationCompleted = AddressOf Me.OnUpdateProductLevelCountOperationCompleted
            End If
            ' The argument order must stay product code, weight, count, to line up with the
            ' operation's parameters.
            Me.InvokeAsync("UpdateProductLevelCount", New Object() {strProductCode, sngWeight, sngCount}, Me.UpdateProductLevelCountOperationCompleted, userState)
        End Sub
        
        Private Sub OnUpdateProductLevelCountOperationCompleted(ByVal arg As Object)
            ' The reply is dropped if no handler has subscribed.
            If (Not (Me.UpdateProductLevelCountCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Results goes to the event arguments unchanged, so subscribers receive the same
                ' raw Object value the blocking form returns.
                RaiseEvent UpdateProductLevelCountCompleted(Me, New UpdateProductLevelCountCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Sends one product code and expects a DataSet back. The code travels as an element named
        ''' strProductCode.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org//PCSWebServices/GetProductDate", RequestNamespace:="http://tempuri.org//PCSWebServices", ResponseNamespace:="http://tempuri.org//PCSWebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetProductDate(ByVal strProductCode As String) As System.Data.DataSet
            ' Blocks until the reply arrives. A fault from the service is thrown here.
            Dim results() As Object = Me.Invoke("GetProductDate", New Object() {strProductCode})
            ' A DataSet result passes through CType unchanged; Nothing stays Nothing; any other
            ' type throws.
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        Public Function BeginGetProductDate(ByVal strProductCode As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Starts the lookup without waiting. Pair it with EndGetProductDate.
            Return Me.BeginInvoke("GetProductDate", New Object() {strProductCode}, callback, asyncState)
        End Function
        
        Public Function EndGetProductDate(ByVal asyncResult As System.IAsyncResult) As System.Data.DataSet
            ' Rethrows any failure from the call, then reads the reply's first value.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        Public Overloads Sub GetProductDateAsync(ByVal strProductCode As String)
            ' Calls the overload below with Nothing as userState.
            Me.GetProductDateAsync(strProductCode, Nothing)
        End Sub
        
        Public Overloads Sub GetProductDateAsync(ByVal strProductCode As String, ByVal userState As Object)
            ' The delegate field is filled once and then reused.
            If (Me.GetProductDateOperationCompleted Is Nothing) Then
                Me.GetProductDateOperationCompleted = AddressOf Me.OnGetProductDateOperationCompleted
            End If
            ' Returns at once. The DataSet arrives later through GetProductDateCompleted.
            Me.InvokeAsync("GetProductDate", New Object() {strProductCode}, Me.GetProductDateOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetProductDateOperationCompleted(ByVal arg As Object)
            ' With no handlers attached, the result is discarded.
            If (Not (Me.GetProductDateCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Passes the uncast Results array, Error, Cancelled flag and token on to
                ' subscribers.
                RaiseEvent GetProductDateCompleted(Me, New GetProductDateCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Sends a Date and returns a DataSet. The whole value, including time of day, is
        ''' serialized as a date-time, so passing a value with a time is not the same as passing
        ''' midnight of that day.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org//PCSWebServices/DownloadTablesLotInformation", RequestNamespace:="http://tempuri.org//PCSWebServices", ResponseNamespace:="http://tempuri.org//PCSWebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function DownloadTablesLotInformation(ByVal dt As Date) As System.Data.DataSet
            ' The Date is boxed into the argument array as its only element.
            Dim results() As Object = Me.Invoke("DownloadTablesLotInformation", New Object() {dt})
            ' The reply's first value is cast to DataSet. Nothing passes through, and a different
            ' type throws.
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        Public Function BeginDownloadTablesLotInformation(ByVal dt As Date, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' The same single Date argument is sent, with completion routed to callback.
            Return Me.BeginInvoke("DownloadTablesLotInformation", New Object() {dt}, callback, asyncState)
        End Function
        
        Public Function EndDownloadTablesLotInformation(ByVal asyncResult As System.IAsyncResult) As System.Data.DataSet
            ' EndInvoke throws if the call failed, so the cast only runs after success.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            ' Same conversion as the blocking form.
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        Public Overloads Sub DownloadTablesLotInformationAsync(ByVal dt As Date)
            ' No userState is attached for this overload.
            Me.DownloadTablesLotInformationAsync(dt, Nothing)
        End Sub
        
        Public Overloads Sub DownloadTablesLotInformationAsync(ByVal dt As Date, ByVal userState As Object)
            ' The completion delegate is created lazily and then kept.
            If (Me.DownloadTablesLotInformationOperationCompleted Is Nothing) Then
                Me.DownloadTablesLotInformationOperationCompleted = AddressOf Me.OnDownloadTablesLotInformationOperationCompleted
            End If
            ' The DataSet comes back later, inside the event arguments, not as a return value.
            Me.InvokeAsync("DownloadTablesLotInformation", New Object() {dt}, Me.DownloadTablesLotInformationOperationCompleted, userState)
        End Sub
        
        Private Sub OnDownloadTablesLotInformationOperationCompleted(ByVal arg As Object)
            ' No subscribers means the downloaded data is dropped.
            If (Not (Me.DownloadTablesLotInformationCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Raw Results go to the event argument type, which takes on the DataSet
                ' conversion.
                RaiseEvent DownloadTablesLotInformationCompleted(Me, New DownloadTablesLotInformationCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Sends a whole DataSet as the request body and returns the reply value as an uncast
        ''' Object.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org//PCSWebServices/UploadNewMobileOrders", RequestNamespace:="http://tempuri.org//PCSWebServices", ResponseNamespace:="http://tempuri.org//PCSWebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function UploadNewMobileOrders(ByVal ds As System.Data.DataSet) As Object
            ' The DataSet is serialized into the request when the call is made, so changes made to
            ' it afterwards are not sent.
            Dim results() As Object = Me.Invoke("UploadNewMobileOrders", New Object() {ds})
            ' Element 0 is returned as is. Callers must convert it and handle Nothing.
            Return results(0)
        End Function
        
        Public Function BeginUploadNewMobileOrders(ByVal ds As System.Data.DataSet, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' The DataSet is the only request value. callback and asyncState come after it.
            Return Me.BeginInvoke("UploadNewMobileOrders", New Object() {ds}, callback, asyncState)
        End Function
        
        Public Function EndUploadNewMobileOrders(ByVal asyncResult As System.IAsyncResult) As Object
            ' Rethrows any failure before the reply value is read.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            ' Returns the first reply value as Object without conversion.
            Return results(0)
        End Function
        
        Public Overloads Sub UploadNewMobileOrdersAsync(ByVal ds As System.Data.DataSet)
            ' Forwards with Nothing as userState.
            Me.UploadNewMobileOrdersAsync(ds, Nothing)
        End Sub
        
        Public Overloads Sub UploadNewMobileOrdersAsync(ByVal ds As System.Data.DataSet, ByVal userState As Object)
            ' Builds the completion delegate on first use.
            If (Me.UploadNewMobileOrdersOperationCompleted Is Nothing) Then
                Me.UploadNewMobileOrdersOperationCompleted = AddressOf Me.OnUploadNewMobileOrdersOperationCompleted
            End If
            ' Returns before the upload finishes. The outcome comes back through
            ' UploadNewMobileOrdersCompleted.
            Me.InvokeAsync("UploadNewMobileOrders", New Object() {ds}, Me.UploadNewMobileOrdersOperationCompleted, userState)
        End Sub
        
        Private Sub OnUploadNewMobileOrdersOperationCompleted(ByVal arg As Object)
            ' If nobody listens, an upload error goes unreported.
            If (Not (Me.UploadNewMobileOrdersCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The uncast Results array, error state and token reach subscribers unchanged.
                RaiseEvent UploadNewMobileOrdersCompleted(Me, New UploadNewMobileOrdersCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Sends a DataSet followed by a Date. The two must stay in this order in every form,
        ''' because the arguments are matched by position.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org//PCSWebServices/UploadFixedCustomerOrder", RequestNamespace:="http://tempuri.org//PCSWebServices", ResponseNamespace:="http://tempuri.org//PCSWebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function UploadFixedCustomerOrder(ByVal ds As System.Data.DataSet, ByVal dteDate As Date) As Object
            ' For example, a DataSet and a date go out as {ds, dteDate}. The reply's first value
            ' is returned uncast.
            Dim results() As Object = Me.Invoke("UploadFixedCustomerOrder", New Object() {ds, dteDate})
            Return results(0)
        End Function
        
        Public Function BeginUploadFixedCustomerOrder(ByVal ds As System.Data.DataSet, ByVal dteDate As Date, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Same two values and order as the blocking form.
            Return Me.BeginInvoke("UploadFixedCustomerOrder", New Object() {ds, dteDate}, callback, asyncState)
        End Function
        
        Public Function EndUploadFixedCustomerOrder(ByVal asyncResult As System.IAsyncResult) As Object
            ' EndInvoke throws on failure. Otherwise the first reply value is returned as Object.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return results(0)
        End Function
        
        Public Overloads Sub UploadFixedCustomerOrderAsync(ByVal ds As System.Data.DataSet, ByVal dteDate As Date)
            ' No userState is supplied.
            Me.UploadFixedCustomerOrderAsync(ds, dteDate, Nothing)
        End Sub
        
        Public Overloads Sub UploadFixedCustomerOrderAsync(ByVal ds As System.Data.DataSet, ByVal dteDate As Date, ByVal userState As Object)
            ' The delegate field is set only if it is empty, so later calls reuse the same
            ' callback.
            If (Me.UploadFixedCustomerOrderOperationCompleted Is Nothing) Then
                Me.UploadFixedCustomerOrderOperationCompleted = AddressOf Me.OnUploadFixedCustomerOrderOperationCompleted
            End If
            ' Both values are queued in the same order as the blocking call.
            Me.InvokeAsync("UploadFixedCustomerOrder", New Object() {ds, dteDate}, Me.UploadFixedCustomerOrderOperationCompleted, userState)
        End Sub
        
        Private Sub OnUploadFixedCustomerOrderOperationCompleted(ByVal arg As Object)
            ' Without handlers, the upload result is discarded.
            If (Not (Me.UploadFixedCustomerOrderCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Results passes through uncast, so subscribers see the same Object the blocking
                ' form returns.
                RaiseEvent UploadFixedCustomerOrderCompleted(Me, New UploadFixedCustomerOrderCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Sends five strings and one Integer and returns a string array. The strings are matched
        ''' only by position, so swapping, say, upSex and upEarTag would compile and would send the
        ''' wrong elements.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org//PCSWebServices/CheckNLISExceptionsKnockingBox", RequestNamespace:="http://tempuri.org//PCSWebServices", ResponseNamespace:="http://tempuri.org//PCSWebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function CheckNLISExceptionsKnockingBox(ByVal strRFID As String, ByVal upRFID As String, ByVal upSex As String, ByVal upDentition As Integer, ByVal upEarTag As String, ByVal upNote As String) As String()
            ' The array order strRFID, upRFID, upSex, upDentition, upEarTag, upNote must match the
            ' parameter list above.
            Dim results() As Object = Me.Invoke("CheckNLISExceptionsKnockingBox", New Object() {strRFID, upRFID, upSex, upDentition, upEarTag, upNote})
            ' A Nothing reply becomes a Nothing array, not an empty one, so check it before
            ' reading its Length.
            Return CType(results(0),String())
        End Function
        
        Public Function BeginCheckNLISExceptionsKnockingBox(ByVal strRFID As String, ByVal upRFID As String, ByVal upSex As String, ByVal upDentition As Integer, ByVal upEarTag As String, ByVal upNote As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Same six values in the same order. callback and asyncState come last.
            Return Me.BeginInvoke("CheckNLISExceptionsKnockingBox", New Object() {strRFID, upRFID, upSex, upDentition, upEarTag, upNote}, callback, asyncState)
        End Function
        
        Public Function EndCheckNLISExceptionsKnockingBox(ByVal asyncResult As System.IAsyncResult) As String()
            ' EndInvoke rethrows any failure before the cast.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            ' The same String() conversion applies, including the Nothing case.
            Return CType(results(0),String())
        End Function
        
        Public Overloads Sub CheckNLISExceptionsKnockingBoxAsync(ByVal strRFID As String, ByVal upRFID As String, ByVal upSex As String, ByVal upDentition As Integer, ByVal upEarTag As String, ByVal upNote As String)
            ' Forwards all six arguments with Nothing as userState.
            Me.CheckNLISExceptionsKnockingBoxAsync(strRFID, upRFID, upSex, upDentition, upEarTag, upNote, Nothing)
        End Sub
        
        Public Overloads Sub CheckNLISExceptionsKnockingBoxAsync(ByVal strRFID As String, ByVal upRFID As String, ByVal upSex As String, ByVal upDentition As Integer, ByVal upEarTag As String, ByVal upNote As String, ByVal userState As Object)
            ' The completion delegate is created once and cached.
            If (Me.CheckNLISExceptionsKnockingBoxOperationCompleted Is Nothing) Then
                Me.CheckNLISExceptionsKnockingBoxOperationCompleted = AddressOf Me.OnCheckNLISExceptionsKnockingBoxOperationCompleted
            End If
            ' The six-value array is built in the same order as the blocking call.
            Me.InvokeAsync("CheckNLISExceptionsKnockingBox", New Object() {strRFID, upRFID, upSex, upDentition, upEarTag, upNote}, Me.CheckNLISExceptionsKnockingBoxOperationCompleted, userState)
        End Sub
        
        Private Sub OnCheckNLISExceptionsKnockingBoxOperationCompleted(ByVal arg As Object)
            ' With no subscribers, the returned strings are never seen.
            If (Not (Me.CheckNLISExceptionsKnockingBoxCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The raw Results array is handed over, so conversion to a string array is left to
                ' the event argument type.
                RaiseEvent CheckNLISExceptionsKnockingBoxCompleted(Me, New CheckNLISExceptionsKnockingBoxCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Sends a DataSet and returns a single string read from the reply.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org//PCSWebServices/Sync_Products_Dataset", RequestNamespace:="http://tempuri.org//PCSWebServices", ResponseNamespace:="http://tempuri.org//PCSWebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function Sync_Products_Dataset(ByVal dsProducts As System.Data.DataSet) As String
            ' The DataSet is the only request value, serialized when the call is made.
            Dim results() As Object = Me.Invoke("Sync_Products_Dataset", New Object() {dsProducts})
            ' CType turns a Nothing reply into Nothing and throws if the value is not a string.
            Return CType(results(0),String)
        End Function
        
        Public Function BeginSync_Products_Dataset(ByVal dsProducts As System.Data.DataSet, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Starts the sync request without blocking. Finish it with EndSync_Products_Dataset.
            Return Me.BeginInvoke("Sync_Products_Dataset", New Object() {dsProducts}, callback, asyncState)
        End Function
        
        Public Function EndSync_Products_Dataset(ByVal asyncResult As System.IAsyncResult) As String
            ' Any failure from the call is rethrown here.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            ' Converts the first reply value to String, as in the blocking form.
            Return CType(results(0),String)
        End Function
        
        Public Overloads Sub Sync_Products_DatasetAsync(ByVal dsProducts As System.Data.DataSet)
            ' Passes Nothing as userState to the full overload.
            Me.Sync_Products_DatasetAsync(dsProducts, Nothing)
        End Sub
        
        Public Overloads Sub Sync_Products_DatasetAsync(ByVal dsProducts As System.Data.DataSet, ByVal userState As Object)
            ' Creates the completion delegate lazily and reuses it on later calls.
            If (Me.Sync_Products_DatasetOperationCompleted Is Nothing) Then
                Me.Sync_Products_DatasetOperationCompleted = AddressOf Me.OnSync_Products_DatasetOperationCompleted
            End If
            ' Returns at once. The reply string reaches subscribers through
            ' Sync_Products_DatasetCompleted.
            Me.InvokeAsync("Sync_Products_Dataset", New Object() {dsProducts}, Me.Sync_Products_DatasetOperationCompleted, userState)
        End Sub
        
        Private Sub OnSync_Products_DatasetOperationCompleted(ByVal arg As Object)
            ' When no handler is attached, the reply string and any error are discarded.
            If (Not (Me.Sync_Products_DatasetCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Results, Error, Cancelled and UserState pass unchanged into the event arguments
                ' raised to subscribers.
                RaiseEvent Sync_Products_DatasetCompleted(Me, New Sync_Products_DatasetCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
    End Class
    
End Namespace
