' Client proxy that relays SQL statements, DataSet reads and updates, stored-procedure calls,
' pallet inserts, label printing and pallet-total recalculation to a remote SOAP web service, and
' hands back its typed result. Most operations come in four forms, each sending the same argument
' array under the same operation name. The synchronous method serializes the call and blocks. The
' Begin/End pair follows the IAsyncResult pattern, where End must receive the IAsyncResult its
' Begin returned. The Async overloads queue the call and later raise a matching Completed event
' through a cached callback delegate. Every operation name passed to Invoke, BeginInvoke or
' InvokeAsync must match the name of the synchronous method that carries the
' SoapDocumentMethodAttribute, because the base class looks up that method to learn the message
' layout.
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
        ''' Finishes a call started with BeginInvoke under the "ExecuteSQLStatement" name and
        ''' unwraps the service's Boolean reply; the asyncResult must come from that Begin call on
        ''' this same proxy instance.
        ''' </summary>
        Public Function EndExecuteSQLStatement(ByVal asyncResult As System.IAsyncResult) As Boolean
            ' EndInvoke waits if the call is still running and rethrows any transport or SOAP
            ' fault raised during it; on success, slot 0 of the returned array holds the
            ' operation's return value.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            ' With Option Strict Off this conversion is late bound, so a missing return element
            ' that deserializes as Nothing becomes False rather than raising an error.
            Return CType(results(0), Boolean)
        End Function

        ''' <summary>
        ''' Convenience overload: passing Nothing as userState means the Completed event's UserState
        ''' is Nothing, so callers cannot tell concurrent calls apart by state.
        ''' </summary>
        Public Overloads Sub ExecuteSQLStatementAsync(ByVal strSQL As String)
            Me.ExecuteSQLStatementAsync(strSQL, Nothing)
        End Sub

        ''' <summary>
        ''' Starts the call without blocking; the result arrives only through the
        ''' ExecuteSQLStatementCompleted event, and userState is handed back unchanged in its event
        ''' args so the caller can match replies to requests.
        ''' </summary>
        Public Overloads Sub ExecuteSQLStatementAsync(ByVal strSQL As String, ByVal userState As Object)
            ' The callback delegate is created once on first use and cached in the field, so
            ' repeated calls reuse one delegate instead of allocating a new one each time.
            If (Me.ExecuteSQLStatementOperationCompleted Is Nothing) Then
                Me.ExecuteSQLStatementOperationCompleted = AddressOf Me.OnExecuteSQLStatementOperationCompleted
            End If
            ' InvokeAsync posts the completion callback back through the synchronization context
            ' current when the call started, so a call started on a UI thread raises its event on
            ' that thread.
            Me.InvokeAsync("ExecuteSQLStatement", New Object() {strSQL}, Me.ExecuteSQLStatementOperationCompleted, userState)
        End Sub

        ''' <summary>
        ''' Receives the base class's completion notice and converts it into the strongly typed
        ''' event args for this operation.
        ''' </summary>
        Private Sub OnExecuteSQLStatementOperationCompleted(ByVal arg As Object)
            ' The Event suffix names the hidden delegate field that Visual Basic creates for the
            ' ExecuteSQLStatementCompleted event; when no handler is attached, the result is
            ' dropped without building event args.
            If (Not (Me.ExecuteSQLStatementCompletedEvent) Is Nothing) Then
                ' The argument always arrives typed as Object even though the base class passes
                ' InvokeCompletedEventArgs, so it is cast before its parts are read.
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Results, Error and Cancelled are passed through as they are; a handler must
                ' check Error and Cancelled before reading the result, because the result is not
                ' valid after a failed or cancelled call.
                RaiseEvent ExecuteSQLStatementCompleted(Me, New ExecuteSQLStatementCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' Document/literal with wrapped parameters: strSQL becomes a child element of a wrapper
        ''' element named after the operation, and the first string is sent as the SOAPAction header
        ''' the service dispatches on.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org//PCSWebServices/ExecuteSQLStatementSMS", RequestNamespace:="http://tempuri.org//PCSWebServices", ResponseNamespace:="http://tempuri.org//PCSWebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>
        Public Function ExecuteSQLStatementSMS(ByVal strSQL As String) As Boolean
            ' Invoke blocks until the reply arrives or the proxy's timeout expires; server faults
            ' surface as exceptions here instead of as a False result.
            Dim results() As Object = Me.Invoke("ExecuteSQLStatementSMS", New Object() {strSQL})
            ' Only a True or False from the service reaches the caller; any failure detail beyond
            ' that comes through the exception thrown by Invoke.
            Return CType(results(0), Boolean)
        End Function

        ''' <summary>
        ''' Starts the SMS variant of the statement call in the IAsyncResult style; callback runs on
        ''' a pool thread when the reply arrives, and asyncState travels with the IAsyncResult.
        ''' </summary>
        Public Function BeginExecuteSQLStatementSMS(ByVal strSQL As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("ExecuteSQLStatementSMS", New Object() {strSQL}, callback, asyncState)
        End Function

        ''' <summary>
        ''' Must receive the IAsyncResult from BeginExecuteSQLStatementSMS; one from another
        ''' operation's Begin call would deserialize a reply shaped for that other operation.
        ''' </summary>
        Public Function EndExecuteSQLStatementSMS(ByVal asyncResult As System.IAsyncResult) As Boolean
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0), Boolean)
        End Function

        ''' <summary>
        ''' Delegates to the two-argument overload with no user state.
        ''' </summary>
        Public Overloads Sub ExecuteSQLStatementSMSAsync(ByVal strSQL As String)
            Me.ExecuteSQLStatementSMSAsync(strSQL, Nothing)
        End Sub

        ''' <summary>
        ''' Same event-based flow as ExecuteSQLStatementAsync, but reported through
        ''' ExecuteSQLStatementSMSCompleted.
        ''' </summary>
        Public Overloads Sub ExecuteSQLStatementSMSAsync(ByVal strSQL As String, ByVal userState As Object)
            ' The cached delegate is specific to this operation; sharing one delegate across
            ' operations would raise the wrong Completed event.
            If (Me.ExecuteSQLStatementSMSOperationCompleted Is Nothing) Then
                Me.ExecuteSQLStatementSMSOperationCompleted = AddressOf Me.OnExecuteSQLStatementSMSOperationCompleted
            End If
            Me.InvokeAsync("ExecuteSQLStatementSMS", New Object() {strSQL}, Me.ExecuteSQLStatementSMSOperationCompleted, userState)
        End Sub

        ''' <summary>
        ''' Raises ExecuteSQLStatementSMSCompleted only when at least one handler is attached.
        ''' </summary>
        Private Sub OnExecuteSQLStatementSMSOperationCompleted(ByVal arg As Object)
            If (Not (Me.ExecuteSQLStatementSMSCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent ExecuteSQLStatementSMSCompleted(Me, New ExecuteSQLStatementSMSCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' Sends a whole DataSet together with the connection name and the names of the insert,
        ''' delete and update commands, and gets back only a Boolean success flag.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org//PCSWebServices/UpdateDataSet", RequestNamespace:="http://tempuri.org//PCSWebServices", ResponseNamespace:="http://tempuri.org//PCSWebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>
        Public Function UpdateDataSet(ByVal ConnectionName As String, ByVal insertCommandName As String, ByVal deleteCommandName As String, ByVal updateCommandName As String, ByVal ds As System.Data.DataSet, ByVal TableName As Object) As Boolean
            ' The array order must follow the declared parameter order of UpdateDataSet, because
            ' Invoke serializes the values by position against that method's parameters; swapping
            ' two strings here would silently send each command name under the wrong element.
            Dim results() As Object = Me.Invoke("UpdateDataSet", New Object() {ConnectionName, insertCommandName, deleteCommandName, updateCommandName, ds, TableName})
            ' Nothing from the service is written back into ds; the only output is this flag, so
            ' any key values or change state the service produces are not visible to the caller.
            Return CType(results(0), Boolean)
        End Function

        ''' <summary>
        ''' IAsyncResult form of UpdateDataSet; ds is serialized when the request is written, so
        ''' changing it after this call returns risks sending a mix of old and new rows.
        ''' </summary>
        Public Function BeginUpdateDataSet(ByVal ConnectionName As String, ByVal insertCommandName As String, ByVal deleteCommandName As String, ByVal updateCommandName As String, ByVal ds As System.Data.DataSet, ByVal TableName As Object, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("UpdateDataSet", New Object() {ConnectionName, insertCommandName, deleteCommandName, updateCommandName, ds, TableName}, callback, asyncState)
        End Function

        ''' <summary>
        ''' Rethrows any failure from the update call, then unwraps the Boolean.
        ''' </summary>
        Public Function EndUpdateDataSet(ByVal asyncResult As System.IAsyncResult) As Boolean
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0), Boolean)
        End Function

        ''' <summary>
        ''' Delegates with a Nothing user state.
        ''' </summary>
        Public Overloads Sub UpdateDataSetAsync(ByVal ConnectionName As String, ByVal insertCommandName As String, ByVal deleteCommandName As String, ByVal updateCommandName As String, ByVal ds As System.Data.DataSet, ByVal TableName As Object)
            Me.UpdateDataSetAsync(ConnectionName, insertCommandName, deleteCommandName, updateCommandName, ds, TableName, Nothing)
        End Sub

        ''' <summary>
        ''' Event-based form of UpdateDataSet; the outcome arrives through UpdateDataSetCompleted.
        ''' </summary>
        Public Overloads Sub UpdateDataSetAsync(ByVal ConnectionName As String, ByVal insertCommandName As String, ByVal deleteCommandName As String, ByVal updateCommandName As String, ByVal ds As System.Data.DataSet, ByVal TableName As Object, ByVal userState As Object)
            ' Lazily binds and caches the handler that converts the base class's completion into
            ' UpdateDataSetCompleted.
            If (Me.UpdateDataSetOperationCompleted Is Nothing) Then
                Me.UpdateDataSetOperationCompleted = AddressOf Me.OnUpdateDataSetOperationCompleted
            End If
            Me.InvokeAsync("UpdateDataSet", New Object() {ConnectionName, insertCommandName, deleteCommandName, updateCommandName, ds, TableName}, Me.UpdateDataSetOperationCompleted, userState)
        End Sub

        ''' <summary>
        ''' Builds UpdateDataSetCompletedEventArgs from the raw completion data when a handler is
        ''' listening.
        ''' </summary>
        Private Sub OnUpdateDataSetOperationCompleted(ByVal arg As Object)
            If (Not (Me.UpdateDataSetCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent UpdateDataSetCompleted(Me, New UpdateDataSetCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' Reads data by connection name and a named select command, passing the command's
        ''' parameter values as an untyped array.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org//PCSWebServices/GetDataSet", RequestNamespace:="http://tempuri.org//PCSWebServices", ResponseNamespace:="http://tempuri.org//PCSWebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>
        Public Function GetDataSet(ByVal ConnectionName As String, ByVal selectCommandName As String, ByVal selectCommandParms() As Object) As System.Data.DataSet
            ' selectCommandParms travels as one element of the argument array, not spread out, so
            ' the service receives the three declared parameters with the third being the whole
            ' array; its elements must be types the XML serializer can write as Object.
            Dim results() As Object = Me.Invoke("GetDataSet", New Object() {ConnectionName, selectCommandName, selectCommandParms})
            ' If the reply's DataSet element is empty, the conversion yields Nothing, so callers
            ' should test for Nothing before reading Tables.
            Return CType(results(0), System.Data.DataSet)
        End Function

        ''' <summary>
        ''' IAsyncResult form of GetDataSet; selectCommandParms is serialized when the request is
        ''' written, not when this method returns.
        ''' </summary>
        Public Function BeginGetDataSet(ByVal ConnectionName As String, ByVal selectCommandName As String, ByVal selectCommandParms() As Object, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("GetDataSet", New Object() {ConnectionName, selectCommandName, selectCommandParms}, callback, asyncState)
        End Function

        ''' <summary>
        ''' Rethrows failures from the call and returns the DataSet, or Nothing when the reply
        ''' carries none.
        ''' </summary>
        Public Function EndGetDataSet(ByVal asyncResult As System.IAsyncResult) As System.Data.DataSet
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0), System.Data.DataSet)
        End Function

        ''' <summary>
        ''' Delegates with a Nothing user state.
        ''' </summary>
        Public Overloads Sub GetDataSetAsync(ByVal ConnectionName As String, ByVal selectCommandName As String, ByVal selectCommandParms() As Object)
            Me.GetDataSetAsync(ConnectionName, selectCommandName, selectCommandParms, Nothing)
        End Sub

        ''' <summary>
        ''' Event-based form of GetDataSet; the DataSet is read from the GetDataSetCompleted event
        ''' args once Error is Nothing and Cancelled is False.
        ''' </summary>
        Public Overloads Sub GetDataSetAsync(ByVal ConnectionName As String, ByVal selectCommandName As String, ByVal selectCommandParms() As Object, ByVal userState As Object)
            If (Me.GetDataSetOperationCompleted Is Nothing) Then
                Me.GetDataSetOperationCompleted = AddressOf Me.OnGetDataSetOperationCompleted
            End If
            Me.InvokeAsync("GetDataSet", New Object() {ConnectionName, selectCommandName, selectCommandParms}, Me.GetDataSetOperationCompleted, userState)
        End Sub

        ''' <summary>
        ''' Raises GetDataSetCompleted with the base class's Results array, whose slot 0 is the
        ''' DataSet.
        ''' </summary>
        Private Sub OnGetDataSetOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetDataSetCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetDataSetCompleted(Me, New GetDataSetCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' Reads a DataSet from a raw SQL string rather than a named command; the string is passed
        ''' through unchanged.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org//PCSWebServices/GetDataSet2", RequestNamespace:="http://tempuri.org//PCSWebServices", ResponseNamespace:="http://tempuri.org//PCSWebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>
        Public Function GetDataSet2(ByVal strSQL As String) As System.Data.DataSet
            ' Same blocking call and fault behaviour as GetDataSet, with a single string argument.
            Dim results() As Object = Me.Invoke("GetDataSet2", New Object() {strSQL})
            Return CType(results(0), System.Data.DataSet)
        End Function

        ''' <summary>
        ''' IAsyncResult form of GetDataSet2.
        ''' </summary>
        Public Function BeginGetDataSet2(ByVal strSQL As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("GetDataSet2", New Object() {strSQL}, callback, asyncState)
        End Function

        ''' <summary>
        ''' Must receive the IAsyncResult returned by BeginGetDataSet2.
        ''' </summary>
        Public Function EndGetDataSet2(ByVal asyncResult As System.IAsyncResult) As System.Data.DataSet
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0), System.Data.DataSet)
        End Function

        ''' <summary>
        ''' Delegates with a Nothing user state.
        ''' </summary>
        Public Overloads Sub GetDataSet2Async(ByVal strSQL As String)
            Me.GetDataSet2Async(strSQL, Nothing)
        End Sub

        ''' <summary>
        ''' Event-based form of GetDataSet2, reported through GetDataSet2Completed.
        ''' </summary>
        Public Overloads Sub GetDataSet2Async(ByVal strSQL As String, ByVal userState As Object)
            If (Me.GetDataSet2OperationCompleted Is Nothing) Then
                Me.GetDataSet2OperationCompleted = AddressOf Me.OnGetDataSet2OperationCompleted
            End If
            Me.InvokeAsync("GetDataSet2", New Object() {strSQL}, Me.GetDataSet2OperationCompleted, userState)
        End Sub

        ''' <summary>
        ''' Forwards the completion as GetDataSet2CompletedEventArgs when a handler is attached.
        ''' </summary>
        Private Sub OnGetDataSet2OperationCompleted(ByVal arg As Object)
            If (Not (Me.GetDataSet2CompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetDataSet2Completed(Me, New GetDataSet2CompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' SMS counterpart of GetDataSet2: the same raw-SQL-in, DataSet-out shape under a different
        ''' operation name and SOAPAction.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org//PCSWebServices/GetDataSetSMS", RequestNamespace:="http://tempuri.org//PCSWebServices", ResponseNamespace:="http://tempuri.org//PCSWebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>
        Public Function GetDataSetSMS(ByVal strSQL As String) As System.Data.DataSet
            ' A Nothing reply element converts to Nothing here, just as in GetDataSet.
            Dim results() As Object = Me.Invoke("GetDataSetSMS", New Object() {strSQL})
            Return CType(results(0), System.Data.DataSet)
        End Function

        ''' <summary>
        ''' IAsyncResult form of GetDataSetSMS.
        ''' </summary>
        Public Function BeginGetDataSetSMS(ByVal strSQL As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("GetDataSetSMS", New Object() {strSQL}, callback, asyncState)
        End Function

        ''' <summary>
        ''' Rethrows failures and returns the DataSet, or Nothing.
        ''' </summary>
        Public Function EndGetDataSetSMS(ByVal asyncResult As System.IAsyncResult) As System.Data.DataSet
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0), System.Data.DataSet)
        End Function

        ''' <summary>
        ''' Delegates with a Nothing user state.
        ''' </summary>
        Public Overloads Sub GetDataSetSMSAsync(ByVal strSQL As String)
            Me.GetDataSetSMSAsync(strSQL, Nothing)
        End Sub

        ''' <summary>
        ''' Event-based form of GetDataSetSMS, reported through GetDataSetSMSCompleted.
        ''' </summary>
        Public Overloads Sub GetDataSetSMSAsync(ByVal strSQL As String, ByVal userState As Object)
            If (Me.GetDataSetSMSOperationCompleted Is Nothing) Then
                Me.GetDataSetSMSOperationCompleted = AddressOf Me.OnGetDataSetSMSOperationCompleted
            End If
            Me.InvokeAsync("GetDataSetSMS", New Object() {strSQL}, Me.GetDataSetSMSOperationCompleted, userState)
        End Sub

        ''' <summary>
        ''' Forwards the completion as GetDataSetSMSCompletedEventArgs when a handler is attached.
        ''' </summary>
        Private Sub OnGetDataSetSMSOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetDataSetSMSCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetDataSetSMSCompleted(Me, New GetDataSetSMSCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' Runs a named stored procedure on a named connection with positional parameter values and
        ''' returns the Integer the service replies with.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org//PCSWebServices/ExecuteNonQuery", RequestNamespace:="http://tempuri.org//PCSWebServices", ResponseNamespace:="http://tempuri.org//PCSWebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>
        Public Function ExecuteNonQuery(ByVal ConnectionName As String, ByVal spName As String, ByVal spParms() As Object) As Integer
            ' spParms is sent as a single array argument, so the number and order of its values
            ' must match what the procedure expects; an empty array is sent as an empty element
            ' list.
            Dim results() As Object = Me.Invoke("ExecuteNonQuery", New Object() {ConnectionName, spName, spParms})
            ' Under Option Strict Off a reply value that deserializes as Nothing converts to 0, so
            ' 0 cannot be told apart from a missing value.
            Return CType(results(0), Integer)
        End Function

        ''' <summary>
        ''' IAsyncResult form of ExecuteNonQuery.
        ''' </summary>
        Public Function BeginExecuteNonQuery(ByVal ConnectionName As String, ByVal spName As String, ByVal spParms() As Object, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("ExecuteNonQuery", New Object() {ConnectionName, spName, spParms}, callback, asyncState)
        End Function

        ''' <summary>
        ''' Rethrows failures and unwraps the Integer result.
        ''' </summary>
        Public Function EndExecuteNonQuery(ByVal asyncResult As System.IAsyncResult) As Integer
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0), Integer)
        End Function

        ''' <summary>
        ''' Delegates with a Nothing user state.
        ''' </summary>
        Public Overloads Sub ExecuteNonQueryAsync(ByVal ConnectionName As String, ByVal spName As String, ByVal spParms() As Object)
            Me.ExecuteNonQueryAsync(ConnectionName, spName, spParms, Nothing)
        End Sub

        ''' <summary>
        ''' Event-based form of ExecuteNonQuery, reported through ExecuteNonQueryCompleted.
        ''' </summary>
        Public Overloads Sub ExecuteNonQueryAsync(ByVal ConnectionName As String, ByVal spName As String, ByVal spParms() As Object, ByVal userState As Object)
            If (Me.ExecuteNonQueryOperationCompleted Is Nothing) Then
                Me.ExecuteNonQueryOperationCompleted = AddressOf Me.OnExecuteNonQueryOperationCompleted
            End If
            Me.InvokeAsync("ExecuteNonQuery", New Object() {ConnectionName, spName, spParms}, Me.ExecuteNonQueryOperationCompleted, userState)
        End Sub

        ''' <summary>
        ''' Forwards the completion as ExecuteNonQueryCompletedEventArgs when a handler is attached.
        ''' </summary>
        Private Sub OnExecuteNonQueryOperationCompleted(ByVal arg As Object)
            If (Not (Me.ExecuteNonQueryCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent ExecuteNonQueryCompleted(Me, New ExecuteNonQueryCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' Records a pallet from a product code, quantity, weight and operator code and returns the
        ''' Long the service sends back.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org//PCSWebServices/InsertNewPallet", RequestNamespace:="http://tempuri.org//PCSWebServices", ResponseNamespace:="http://tempuri.org//PCSWebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>
        Public Function InsertNewPallet(ByVal strProductCode As String, ByVal sngQuantity As Single, ByVal sngWeight As Single, ByVal intOperatorCode As Integer) As Long
            ' The Single and Integer values are boxed into the Object array and written as XML
            ' float and int elements; the order must match the four declared parameters.
            Dim results() As Object = Me.Invoke("InsertNewPallet", New Object() {strProductCode, sngQuantity, sngWeight, intOperatorCode})
            ' Under Option Strict Off a reply value that deserializes as Nothing converts to 0.
            Return CType(results(0), Long)
        End Function

        ''' <summary>
        ''' IAsyncResult form of InsertNewPallet.
        ''' </summary>
        Public Function BeginInsertNewPallet(ByVal strProductCode As String, ByVal sngQuantity As Single, ByVal sngWeight As Single, ByVal intOperatorCode As Integer, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("InsertNewPallet", New Object() {strProductCode, sngQuantity, sngWeight, intOperatorCode}, callback, asyncState)
        End Function

        ''' <summary>
        ''' Rethrows failures and unwraps the Long result.
        ''' </summary>
        Public Function EndInsertNewPallet(ByVal asyncResult As System.IAsyncResult) As Long
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0), Long)
        End Function

        ''' <summary>
        ''' Delegates with a Nothing user state.
        ''' </summary>
        Public Overloads Sub InsertNewPalletAsync(ByVal strProductCode As String, ByVal sngQuantity As Single, ByVal sngWeight As Single, ByVal intOperatorCode As Integer)
            Me.InsertNewPalletAsync(strProductCode, sngQuantity, sngWeight, intOperatorCode, Nothing)
        End Sub

        ''' <summary>
        ''' Event-based form of InsertNewPallet, reported through InsertNewPalletCompleted.
        ''' </summary>
        Public Overloads Sub InsertNewPalletAsync(ByVal strProductCode As String, ByVal sngQuantity As Single, ByVal sngWeight As Single, ByVal intOperatorCode As Integer, ByVal userState As Object)
            If (Me.InsertNewPalletOperationCompleted Is Nothing) Then
                Me.InsertNewPalletOperationCompleted = AddressOf Me.OnInsertNewPalletOperationCompleted
            End If
            Me.InvokeAsync("InsertNewPallet", New Object() {strProductCode, sngQuantity, sngWeight, intOperatorCode}, Me.InsertNewPalletOperationCompleted, userState)
        End Sub

        ''' <summary>
        ''' Forwards the completion as InsertNewPalletCompletedEventArgs when a handler is attached.
        ''' </summary>
        Private Sub OnInsertNewPalletOperationCompleted(ByVal arg As Object)
            If (Not (Me.InsertNewPalletCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent InsertNewPalletCompleted(Me, New InsertNewPalletCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' Asks the service to print a label for a pallet ID and reports its Boolean reply; the
        ''' printing itself happens on the service side.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org//PCSWebServices/PrintPalletLabel", RequestNamespace:="http://tempuri.org//PCSWebServices", ResponseNamespace:="http://tempuri.org//PCSWebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>
        Public Function PrintPalletLabel(ByVal lngPalletID As Long) As Boolean
            ' The Long ID is written as an XML long element, so its full 64-bit range is kept on
            ' the wire.
            Dim results() As Object = Me.Invoke("PrintPalletLabel", New Object() {lngPalletID})
            Return CType(results(0), Boolean)
        End Function

        ''' <summary>
        ''' IAsyncResult form of PrintPalletLabel.
        ''' </summary>
        Public Function BeginPrintPalletLabel(ByVal lngPalletID As Long, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("PrintPalletLabel", New Object() {lngPalletID}, callback, asyncState)
        End Function

        ''' <summary>
        ''' Rethrows failures and unwraps the Boolean.
        ''' </summary>
        Public Function EndPrintPalletLabel(ByVal asyncResult As System.IAsyncResult) As Boolean
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0), Boolean)
        End Function

        ''' <summary>
        ''' Delegates with a Nothing user state.
        ''' </summary>
        Public Overloads Sub PrintPalletLabelAsync(ByVal lngPalletID As Long)
            Me.PrintPalletLabelAsync(lngPalletID, Nothing)
        End Sub

        ''' <summary>
        ''' Event-based form of PrintPalletLabel, reported through PrintPalletLabelCompleted.
        ''' </summary>
        Public Overloads Sub PrintPalletLabelAsync(ByVal lngPalletID As Long, ByVal userState As Object)
            If (Me.PrintPalletLabelOperationCompleted Is Nothing) Then
                Me.PrintPalletLabelOperationCompleted = AddressOf Me.OnPrintPalletLabelOperationCompleted
            End If
            Me.InvokeAsync("PrintPalletLabel", New Object() {lngPalletID}, Me.PrintPalletLabelOperationCompleted, userState)
        End Sub

        ''' <summary>
        ''' Forwards the completion as PrintPalletLabelCompletedEventArgs when a handler is
        ''' attached.
        ''' </summary>
        Private Sub OnPrintPalletLabelOperationCompleted(ByVal arg As Object)
            If (Not (Me.PrintPalletLabelCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent PrintPalletLabelCompleted(Me, New PrintPalletLabelCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' Same shape as PrintPalletLabel, keyed by a batch ID and sent under the PrintBatchLabel
        ''' operation.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org//PCSWebServices/PrintBatchLabel", RequestNamespace:="http://tempuri.org//PCSWebServices", ResponseNamespace:="http://tempuri.org//PCSWebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>
        Public Function PrintBatchLabel(ByVal lngBatchID As Long) As Boolean
            ' Blocks until the service replies; a fault is thrown here rather than returned as
            ' False.
            Dim results() As Object = Me.Invoke("PrintBatchLabel", New Object() {lngBatchID})
            Return CType(results(0), Boolean)
        End Function

        ''' <summary>
        ''' IAsyncResult form of PrintBatchLabel.
        ''' </summary>
        Public Function BeginPrintBatchLabel(ByVal lngBatchID As Long, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("PrintBatchLabel", New Object() {lngBatchID}, callback, asyncState)
        End Function

        ''' <summary>
        ''' Rethrows failures and unwraps the Boolean.
        ''' </summary>
        Public Function EndPrintBatchLabel(ByVal asyncResult As System.IAsyncResult) As Boolean
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0), Boolean)
        End Function

        ''' <summary>
        ''' Delegates with a Nothing user state.
        ''' </summary>
        Public Overloads Sub PrintBatchLabelAsync(ByVal lngBatchID As Long)
            Me.PrintBatchLabelAsync(lngBatchID, Nothing)
        End Sub

        ''' <summary>
        ''' Event-based form of PrintBatchLabel, reported through PrintBatchLabelCompleted.
        ''' </summary>
        Public Overloads Sub PrintBatchLabelAsync(ByVal lngBatchID As Long, ByVal userState As Object)
            If (Me.PrintBatchLabelOperationCompleted Is Nothing) Then
                Me.PrintBatchLabelOperationCompleted = AddressOf Me.OnPrintBatchLabelOperationCompleted
            End If
            Me.InvokeAsync("PrintBatchLabel", New Object() {lngBatchID}, Me.PrintBatchLabelOperationCompleted, userState)
        End Sub

        ''' <summary>
        ''' Forwards the completion as PrintBatchLabelCompletedEventArgs when a handler is attached.
        ''' </summary>
        Private Sub OnPrintBatchLabelOperationCompleted(ByVal arg As Object)
            If (Not (Me.PrintBatchLabelCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent PrintBatchLabelCompleted(Me, New PrintBatchLabelCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' Same shape as the other label calls, keyed by a customer ID and sent under the
        ''' PrintCustomerLabel operation.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org//PCSWebServices/PrintCustomerLabel", RequestNamespace:="http://tempuri.org//PCSWebServices", ResponseNamespace:="http://tempuri.org//PCSWebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>
        Public Function PrintCustomerLabel(ByVal lngCustomerID As Long) As Boolean
            ' Blocks until the service replies; a fault is thrown here rather than returned as
            ' False.
            Dim results() As Object = Me.Invoke("PrintCustomerLabel", New Object() {lngCustomerID})
            Return CType(results(0), Boolean)
        End Function

        ''' <summary>
        ''' IAsyncResult form of PrintCustomerLabel.
        ''' </summary>
        Public Function BeginPrintCustomerLabel(ByVal lngCustomerID As Long, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("PrintCustomerLabel", New Object() {lngCustomerID}, callback, asyncState)
        End Function

        ''' <summary>
        ''' Rethrows failures and unwraps the Boolean.
        ''' </summary>
        Public Function EndPrintCustomerLabel(ByVal asyncResult As System.IAsyncResult) As Boolean
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0), Boolean)
        End Function

        ''' <summary>
        ''' Delegates with a Nothing user state.
        ''' </summary>
        Public Overloads Sub PrintCustomerLabelAsync(ByVal lngCustomerID As Long)
            Me.PrintCustomerLabelAsync(lngCustomerID, Nothing)
        End Sub

        ''' <summary>
        ''' Event-based form of PrintCustomerLabel, reported through PrintCustomerLabelCompleted.
        ''' </summary>
        Public Overloads Sub PrintCustomerLabelAsync(ByVal lngCustomerID As Long, ByVal userState As Object)
            If (Me.PrintCustomerLabelOperationCompleted Is Nothing) Then
                Me.PrintCustomerLabelOperationCompleted = AddressOf Me.OnPrintCustomerLabelOperationCompleted
            End If
            Me.InvokeAsync("PrintCustomerLabel", New Object() {lngCustomerID}, Me.PrintCustomerLabelOperationCompleted, userState)
        End Sub

        ''' <summary>
        ''' Forwards the completion as PrintCustomerLabelCompletedEventArgs when a handler is
        ''' attached.
        ''' </summary>
        Private Sub OnPrintCustomerLabelOperationCompleted(ByVal arg As Object)
            If (Not (Me.PrintCustomerLabelCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent PrintCustomerLabelCompleted(Me, New PrintCustomerLabelCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' Asks the service to recalculate totals for one pallet ID; the proxy receives only the
        ''' Boolean flag, not the totals, so callers must read them back through another call.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org//PCSWebServices/CalcPalletTotals", RequestNamespace:="http://tempuri.org//PCSWebServices", ResponseNamespace:="http://tempuri.org//PCSWebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>
        Public Function CalcPalletTotals(ByVal lngPalletID As Long) As Boolean
            ' Blocks until the service replies; a fault is thrown here rather than returned as
            ' False.
            Dim results() As Object = Me.Invoke("CalcPalletTotals", New Object() {lngPalletID})
            Return CType(results(0), Boolean)
        End Function

        ''' <summary>
        ''' IAsyncResult form of CalcPalletTotals.
        ''' </summary>
        Public Function BeginCalcPalletTotals(ByVal lngPalletID As Long, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("CalcPalletTotals", New Object() {lngPalletID}, callback, asyncState)
        End Function

        ''' <summary>
        ''' Rethrows failures and unwraps the Boolean.
        ''' </summary>
        Public Function EndCalcPalletTotals(ByVal asyncResult As System.IAsyncResult) As Boolean
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0), Boolean)
        End Function

        ''' <summary>
        ''' Delegates with a Nothing user state.
        ''' </summary>
        Public Overloads Sub CalcPalletTotalsAsync(ByVal lngPalletID As Long)
            Me.CalcPalletTotalsAsync(lngPalletID, Nothing)
        End Sub

        ''' <summary>
        ''' Event-based form of CalcPalletTotals, reported through CalcPalletTotalsCompleted.
        ''' </summary>
        Public Overloads Sub CalcPalletTotalsAsync(ByVal lngPalletID As Long, ByVal userState As Object)
            If (Me.CalcPalletTotalsOperationCompleted Is Nothing) Then
                Me.CalcPalletTotalsOperationCompleted = AddressOf Me.OnCalcPalletTotalsOperationCompleted
            End If
            Me.InvokeAsync("CalcPalletTotals", New Object() {lngPalletID}, Me.CalcPalletTotalsOperationCompleted, userState)
        End Sub

        ''' <summary>
        ''' Forwards the completion as CalcPalletTotalsCompletedEventArgs when a handler is
        ''' attached.
        ''' </summary>
        Private Sub OnCalcPalletTotalsOperationCompleted(ByVal arg As Object)
            If (Not (Me.CalcPalletTotalsCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg, System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent CalcPalletTotalsCompleted(Me, New CalcPalletTotalsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        ''' <summary>
        ''' Sends one transaction made of ten values and returns the Long the service replies with;
        ''' only the synchronous form and the Begin/End pair exist for this operation.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://tempuri.org//PCSWebServices/InsertBoningRoomTransactionLimited", RequestNamespace:="http://tempuri.org//PCSWebServices", ResponseNamespace:="http://tempuri.org//PCSWebServices", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>
        Public Function InsertBoningRoomTransactionLimited(ByVal strProductCode As String, ByVal lngProductEAN As Long, ByVal strGradeCode As String, ByVal blnFresh As Boolean, ByVal strPackageCode As String, ByVal intPieces As Integer, ByVal sngWeight As Single, ByVal blnExport As Boolean, ByVal blnCarton As Boolean, ByVal intOperator As Integer) As Long
            ' The ten values must stay in declared order: strProductCode, lngProductEAN,
            ' strGradeCode, blnFresh, strPackageCode, intPieces, sngWeight, blnExport, blnCarton,
            ' intOperator. Swapping blnExport and blnCarton, for example, would still serialize
            ' without error but would send each flag under the other's element.
            Dim results() As Object = Me.Invoke("InsertBoningRoomTransactionLimited", New Object() {strProductCode, lngProductEAN, strGradeCode, blnFresh, strPackageCode, intPieces, sngWeight, blnExport, blnCarton, intOperator})
            Return CType(results(0), Long)
        End Function

        ''' <summary>
        ''' The argument array is identical to the synchronous call; callback and asyncState are
        ''' used only by the proxy and are not sent to the service.
        ''' </summary>
        Public Function BeginInsertBoningRoomTransactionLimited(ByVal strProductCode As String, ByVal lngProductEAN As Long, ByVal strGradeCode As String, ByVal blnFresh As Boolean, ByVal strPackageCode As String, ByVal intPieces As Integer, ByVal sngWeight As Single, ByVal blnExport As Boolean, ByVal blnCarton As Boolean, ByVal intOperator As Integer, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("InsertBoningRoomTransactionLimited", New Object() {strProductCode, lngProductEAN, strGradeCode, blnFresh, strPackageCode, intPieces, sngWeight, blnExport, blnCarton, intOperator}, callback, asyncState)
        End Function

        ''' <summary>
        ''' Must receive the IAsyncResult from BeginInsertBoningRoomTransactionLimited; failures are
        ''' rethrown here, and a reply value that deserializes as Nothing converts to 0.
        ''' </summary>
        Public Function EndInsertBoningRoomTransactionLimited(ByVal asyncResult As System.IAsyncResult) As Long
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0), Long)
        End Function

    End Class

End Namespace
