' The rest of the HQ web service proxy (PCSWS): the completion delegates of its events and the
' event arguments that carry each operation's result, in the form of the ones in Reference.vb.

Namespace PCSWS

    ''' <summary>
    ''' A handler with this signature receives the outcome of the call, but a failed or cancelled
    ''' call does not throw here. It throws only when the handler reads e.Result.
    ''' </summary>
    Public Delegate Sub InsertBoningRoomTransactionLimitedCompletedEventHandler(ByVal sender As Object, ByVal e As InsertBoningRoomTransactionLimitedCompletedEventArgs)

    ''' <summary>
    ''' Carries the Long that the limited boning room transaction insert returns. The constructor is
    ''' Friend, so only code in this assembly builds these arguments; handlers elsewhere can only
    ''' read them.
    ''' </summary>
    Public Class InsertBoningRoomTransactionLimitedCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        ''' <summary>
        ''' Holds the operation's return values in call order. Result reads only element 0, and only
        ''' after the failure check, so on a failed call this array may be Nothing without harm.
        ''' </summary>
        Private results() As Object

        ''' <summary>
        ''' exception, cancelled and userState go straight to the base class, which exposes them as
        ''' Error, Cancelled and UserState. UserState is what lets a caller with several calls in
        ''' flight tell their completions apart.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            ' Me. is needed because the parameter has the same name as the field. A bare results =
            ' results would assign the parameter to itself and leave the field Nothing, so every
            ' later Result read would fail.
            Me.results = results
        End Sub

        ''' <summary>
        ''' Computed on every read, so reading it twice repeats both the failure check and the
        ''' conversion.
        ''' </summary>
        Public ReadOnly Property Result() As Long
            Get
                ' The base check throws TargetInvocationException, with Error as its
                ' InnerException, when the call failed, or InvalidOperationException when it was
                ' cancelled. The conversion below therefore runs only for a call that completed.
                Me.RaiseExceptionIfNecessary
                ' CType to Long follows VB conversion rules. A boxed Integer 7 widens to 7, a
                ' Nothing element yields 0, and text that is not a number throws
                ' InvalidCastException.
                Return CType(Me.results(0), Long)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' This completion has no typed result, so handlers get the base arguments and must test
    ''' e.Error and e.Cancelled themselves. Nothing here throws on their behalf.
    ''' </summary>
    Public Delegate Sub ProcessGoodsReceivedCompletedEventHandler(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)

    ''' <summary>
    ''' Like goods received, the goods despatched completion reports only error, cancellation and
    ''' user state, with no value to read.
    ''' </summary>
    Public Delegate Sub ProcessGoodsDespatchedCompletedEventHandler(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)

    ''' <summary>
    ''' With no Result property to rethrow the failure, a handler of this type that ignores e.Error
    ''' will treat a failed sub-operation as a success.
    ''' </summary>
    Public Delegate Sub ProcessSubOperationCompletedEventHandler(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)

    ''' <summary>
    ''' Success of the SMS order detail print is signalled only by Error being Nothing and Cancelled
    ''' being False, since no result travels with it.
    ''' </summary>
    Public Delegate Sub SMSPrintCustomerOrderDetailsCompletedEventHandler(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)

    ''' <summary>
    ''' The NLIS exception check delivers its answer as a DataSet, through the arguments class
    ''' below.
    ''' </summary>
    Public Delegate Sub CheckNLISExceptionsCompletedEventHandler(ByVal sender As Object, ByVal e As CheckNLISExceptionsCompletedEventArgs)

    ''' <summary>
    ''' Follows the same layout as the other result classes here: a private result array, a Friend
    ''' constructor and a guarded Result.
    ''' </summary>
    Public Class CheckNLISExceptionsCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        ''' <summary>
        ''' The base constructor has no parameter for results, so the subclass keeps the array in
        ''' its own field.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As System.Data.DataSet
            Get
                Me.RaiseExceptionIfNecessary
                ' CType to DataSet is a reference conversion. A Nothing element stays Nothing, so
                ' a handler should check for it before reading Tables, and an element of any other
                ' type throws InvalidCastException.
                Return CType(Me.results(0), System.Data.DataSet)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Handler type for the product level count update. Its arguments expose an untyped result.
    ''' </summary>
    Public Delegate Sub UpdateProductLevelCountCompletedEventHandler(ByVal sender As Object, ByVal e As UpdateProductLevelCountCompletedEventArgs)

    Public Class UpdateProductLevelCountCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        ''' <summary>
        ''' Because the constructor is Friend, handlers outside this assembly only ever receive
        ''' instances built inside it.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        ''' <summary>
        ''' Typed as Object, so the handler decides what the value is and must cast it itself.
        ''' </summary>
        Public ReadOnly Property Result() As Object
            Get
                Me.RaiseExceptionIfNecessary
                ' CType to Object performs no conversion. The element comes back exactly as
                ' stored, including Nothing.
                Return CType(Me.results(0), Object)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' The product date lookup completes with a DataSet result.
    ''' </summary>
    Public Delegate Sub GetProductDateCompletedEventHandler(ByVal sender As Object, ByVal e As GetProductDateCompletedEventArgs)

    Public Class GetProductDateCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        ''' <summary>
        ''' The field is private and has no setter, so only the array handed to the constructor
        ''' decides what Result returns.
        ''' </summary>
        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As System.Data.DataSet
            Get
                ' A handler that wants to avoid the exception can test e.Error and e.Cancelled
                ' first and read Result only when both show success.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0), System.Data.DataSet)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion of the lot information download. The rows arrive as a DataSet.
    ''' </summary>
    Public Delegate Sub DownloadTablesLotInformationCompletedEventHandler(ByVal sender As Object, ByVal e As DownloadTablesLotInformationCompletedEventArgs)

    Public Class DownloadTablesLotInformationCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        ''' <summary>
        ''' userState is stored untouched by the base class and comes back through UserState
        ''' whatever the outcome, including on failure or cancellation.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        ''' <summary>
        ''' Returns Nothing if the first element held Nothing. The cast does not create an empty
        ''' DataSet.
        ''' </summary>
        Public ReadOnly Property Result() As System.Data.DataSet
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0), System.Data.DataSet)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion of the mobile order upload, with an untyped result.
    ''' </summary>
    Public Delegate Sub UploadNewMobileOrdersCompletedEventHandler(ByVal sender As Object, ByVal e As UploadNewMobileOrdersCompletedEventArgs)

    Public Class UploadNewMobileOrdersCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        ''' <summary>
        ''' A non-Nothing exception marks the call as failed whatever results holds, and Result then
        ''' throws instead of reading the array.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As Object
            Get
                Me.RaiseExceptionIfNecessary
                ' Whatever value sits at index 0 is returned unchanged, and a value type comes
                ' back boxed.
                Return CType(Me.results(0), Object)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Like the mobile upload, the fixed customer order upload returns an Object result.
    ''' </summary>
    Public Delegate Sub UploadFixedCustomerOrderCompletedEventHandler(ByVal sender As Object, ByVal e As UploadFixedCustomerOrderCompletedEventArgs)

    Public Class UploadFixedCustomerOrderCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        ''' <summary>
        ''' Must hold at least one element for a successful call. An empty array makes Result throw
        ''' IndexOutOfRangeException after the check has passed.
        ''' </summary>
        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As Object
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0), Object)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' The knocking box NLIS check returns a String array rather than a DataSet.
    ''' </summary>
    Public Delegate Sub CheckNLISExceptionsKnockingBoxCompletedEventHandler(ByVal sender As Object, ByVal e As CheckNLISExceptionsKnockingBoxCompletedEventArgs)

    Public Class CheckNLISExceptionsKnockingBoxCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As String()
            Get
                Me.RaiseExceptionIfNecessary
                ' CType between array types does not convert element by element. The stored value
                ' must already be a String array, so an Object array that holds strings throws
                ' InvalidCastException.
                Return CType(Me.results(0), String())
            End Get
        End Property
    End Class

    ''' <summary>
    ''' The products data set sync reports back a single String.
    ''' </summary>
    Public Delegate Sub Sync_Products_DatasetCompletedEventHandler(ByVal sender As Object, ByVal e As Sync_Products_DatasetCompletedEventArgs)

    Public Class Sync_Products_DatasetCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        ''' <summary>
        ''' A cancelled flag of True with no exception still makes Result throw
        ''' InvalidOperationException rather than return the String.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As String
            Get
                Me.RaiseExceptionIfNecessary
                ' CType to String uses VB's string conversion, so a boxed number 5 reads as "5"
                ' and a Nothing element stays Nothing.
                Return CType(Me.results(0), String)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion of SQL statement execution, with a Boolean result.
    ''' </summary>
    Public Delegate Sub ExecuteSQLStatementCompletedEventHandler(ByVal sender As Object, ByVal e As ExecuteSQLStatementCompletedEventArgs)

    Public Class ExecuteSQLStatementCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As Boolean
            Get
                Me.RaiseExceptionIfNecessary
                ' CType to Boolean maps a Nothing element to False, 0 to False and any other
                ' number to True, and it parses the text "True". A handler cannot tell a missing
                ' value from a real False.
                Return CType(Me.results(0), Boolean)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' SMS variant of SQL statement execution, with the same Boolean result and the same conversion
    ''' rules.
    ''' </summary>
    Public Delegate Sub ExecuteSQLStatementSMSCompletedEventHandler(ByVal sender As Object, ByVal e As ExecuteSQLStatementSMSCompletedEventArgs)

    Public Class ExecuteSQLStatementSMSCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As Boolean
            Get
                ' Error is checked before Cancelled, so a call that both failed and was cancelled
                ' raises the TargetInvocationException.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0), Boolean)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion of a DataSet update, reported as a Boolean.
    ''' </summary>
    Public Delegate Sub UpdateDataSetCompletedEventHandler(ByVal sender As Object, ByVal e As UpdateDataSetCompletedEventArgs)

    Public Class UpdateDataSetCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As Boolean
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0), Boolean)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion of the DataSet fetch.
    ''' </summary>
    Public Delegate Sub GetDataSetCompletedEventHandler(ByVal sender As Object, ByVal e As GetDataSetCompletedEventArgs)

    Public Class GetDataSetCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As System.Data.DataSet
            Get
                ' A failed fetch throws here rather than returning Nothing, so Nothing from Result
                ' means the call succeeded without a DataSet.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0), System.Data.DataSet)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Second DataSet fetch operation, which has the same result type as GetDataSet.
    ''' </summary>
    Public Delegate Sub GetDataSet2CompletedEventHandler(ByVal sender As Object, ByVal e As GetDataSet2CompletedEventArgs)

    Public Class GetDataSet2CompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As System.Data.DataSet
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0), System.Data.DataSet)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' SMS variant of the DataSet fetch.
    ''' </summary>
    Public Delegate Sub GetDataSetSMSCompletedEventHandler(ByVal sender As Object, ByVal e As GetDataSetSMSCompletedEventArgs)

    Public Class GetDataSetSMSCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        ''' <summary>
        ''' exception, cancelled and userState are not validated here; the base class records them
        ''' as given.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As System.Data.DataSet
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0), System.Data.DataSet)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Non-query execution completes with an Integer.
    ''' </summary>
    Public Delegate Sub ExecuteNonQueryCompletedEventHandler(ByVal sender As Object, ByVal e As ExecuteNonQueryCompletedEventArgs)

    Public Class ExecuteNonQueryCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As Integer
            Get
                Me.RaiseExceptionIfNecessary
                ' CType to Integer both rounds and range-checks. A boxed Double 2.5 becomes 2
                ' (round half to even), a Long above Integer.MaxValue throws OverflowException,
                ' and Nothing gives 0.
                Return CType(Me.results(0), Integer)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' The new pallet insert returns a Long.
    ''' </summary>
    Public Delegate Sub InsertNewPalletCompletedEventHandler(ByVal sender As Object, ByVal e As InsertNewPalletCompletedEventArgs)

    Public Class InsertNewPalletCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As Long
            Get
                Me.RaiseExceptionIfNecessary
                ' A Nothing element reads as 0 and looks like a real value, so checking e.Error
                ' first is the only way to know the call succeeded.
                Return CType(Me.results(0), Long)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion of the pallet label print, with a Boolean result.
    ''' </summary>
    Public Delegate Sub PrintPalletLabelCompletedEventHandler(ByVal sender As Object, ByVal e As PrintPalletLabelCompletedEventArgs)

    Public Class PrintPalletLabelCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As Boolean
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0), Boolean)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion of the batch label print, with a Boolean result.
    ''' </summary>
    Public Delegate Sub PrintBatchLabelCompletedEventHandler(ByVal sender As Object, ByVal e As PrintBatchLabelCompletedEventArgs)

    Public Class PrintBatchLabelCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        ''' <summary>
        ''' Instances are built once per completion and never changed afterwards, since no member
        ''' writes to results after the constructor.
        ''' </summary>
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As Boolean
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0), Boolean)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion of the customer label print, with a Boolean result.
    ''' </summary>
    Public Delegate Sub PrintCustomerLabelCompletedEventHandler(ByVal sender As Object, ByVal e As PrintCustomerLabelCompletedEventArgs)

    Public Class PrintCustomerLabelCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As Boolean
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0), Boolean)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion of the pallet totals calculation, with a Boolean result.
    ''' </summary>
    Public Delegate Sub CalcPalletTotalsCompletedEventHandler(ByVal sender As Object, ByVal e As CalcPalletTotalsCompletedEventArgs)

    Public Class CalcPalletTotalsCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As Boolean
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0), Boolean)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion of the carcass boning group save, with a Boolean result.
    ''' </summary>
    Public Delegate Sub SaveCarcassBoningGroupCompletedEventHandler(ByVal sender As Object, ByVal e As SaveCarcassBoningGroupCompletedEventArgs)

    Public Class SaveCarcassBoningGroupCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As Boolean
            Get
                ' On a cancelled call this throws InvalidOperationException, so a handler should
                ' read Result only when e.Cancelled is False.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0), Boolean)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' The carcass MSA data fetch delivers its data as a String.
    ''' </summary>
    Public Delegate Sub GetCarcassMSADataCompletedEventHandler(ByVal sender As Object, ByVal e As GetCarcassMSADataCompletedEventArgs)

    Public Class GetCarcassMSADataCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As String
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0), String)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' The carcass existence check answers with a Boolean.
    ''' </summary>
    Public Delegate Sub CheckCarcassExistsCompletedEventHandler(ByVal sender As Object, ByVal e As CheckCarcassExistsCompletedEventArgs)

    Public Class CheckCarcassExistsCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As Boolean
            Get
                Me.RaiseExceptionIfNecessary
                ' A Nothing element reads as False here, the same as a genuine False answer.
                Return CType(Me.results(0), Boolean)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' The carcass weight fetch returns a Single.
    ''' </summary>
    Public Delegate Sub GetCarcassWeightCompletedEventHandler(ByVal sender As Object, ByVal e As GetCarcassWeightCompletedEventArgs)

    Public Class GetCarcassWeightCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As Single
            Get
                Me.RaiseExceptionIfNecessary
                ' CType to Single narrows any wider number. A boxed Double 72.35 becomes the
                ' nearest Single, so the digits read back can differ slightly from the stored
                ' value; Nothing gives 0.
                Return CType(Me.results(0), Single)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' The graded count fetch returns a String rather than a number.
    ''' </summary>
    Public Delegate Sub GetGradedCountCompletedEventHandler(ByVal sender As Object, ByVal e As GetGradedCountCompletedEventArgs)

    Public Class GetGradedCountCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As String
            Get
                Me.RaiseExceptionIfNecessary
                ' A numeric element is turned into text; for example, a boxed Integer 12 reads as
                ' "12".
                Return CType(Me.results(0), String)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion of the picked order upload, with a Boolean result.
    ''' </summary>
    Public Delegate Sub UploadOrderPickedCompletedEventHandler(ByVal sender As Object, ByVal e As UploadOrderPickedCompletedEventArgs)

    Public Class UploadOrderPickedCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As Boolean
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0), Boolean)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' The customer search by string answers with a String.
    ''' </summary>
    Public Delegate Sub SearchCustomerByStringCompletedEventHandler(ByVal sender As Object, ByVal e As SearchCustomerByStringCompletedEventArgs)

    Public Class SearchCustomerByStringCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As String
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0), String)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' The new delivery insert returns a Long.
    ''' </summary>
    Public Delegate Sub InsertNewDeliveryCompletedEventHandler(ByVal sender As Object, ByVal e As InsertNewDeliveryCompletedEventArgs)

    Public Class InsertNewDeliveryCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As Long
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0), Long)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' The new goods received insert returns a Long.
    ''' </summary>
    Public Delegate Sub InsertNewGoodsReceivedCompletedEventHandler(ByVal sender As Object, ByVal e As InsertNewGoodsReceivedCompletedEventArgs)

    Public Class InsertNewGoodsReceivedCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As Long
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0), Long)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' The new goods despatched insert returns a Long.
    ''' </summary>
    Public Delegate Sub InsertNewGoodsDespatchedCompletedEventHandler(ByVal sender As Object, ByVal e As InsertNewGoodsDespatchedCompletedEventArgs)

    Public Class InsertNewGoodsDespatchedCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As Long
            Get
                Me.RaiseExceptionIfNecessary
                ' Converted under the same rules as the boning room insert's Long, so Nothing
                ' reads as 0.
                Return CType(Me.results(0), Long)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' The new order insert completes with a Boolean.
    ''' </summary>
    Public Delegate Sub InsertNewOrderCompletedEventHandler(ByVal sender As Object, ByVal e As InsertNewOrderCompletedEventArgs)

    Public Class InsertNewOrderCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As Boolean
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0), Boolean)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' The order insert with a date returns OrderInsertDetails rather than a Boolean.
    ''' </summary>
    Public Delegate Sub InsertNewOrderWithDateCompletedEventHandler(ByVal sender As Object, ByVal e As InsertNewOrderWithDateCompletedEventArgs)

    Public Class InsertNewOrderWithDateCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As OrderInsertDetails
            Get
                Me.RaiseExceptionIfNecessary
                ' An element of a type unrelated to OrderInsertDetails throws
                ' InvalidCastException.
                Return CType(Me.results(0), OrderInsertDetails)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Handler type for the About call. Like every handler here, it takes the sender first and the
    ''' typed arguments second.
    ''' </summary>
    Public Delegate Sub AboutCompletedEventHandler(ByVal sender As Object, ByVal e As AboutCompletedEventArgs)

    ''' <summary>
    ''' Handler type for the date and time query.
    ''' </summary>
    Public Delegate Sub GetDateTimeCompletedEventHandler(ByVal sender As Object, ByVal e As GetDateTimeCompletedEventArgs)

    ''' <summary>
    ''' Handler type for grading MSA carcass data.
    ''' </summary>
    Public Delegate Sub GradeMSACarcasseDataCompletedEventHandler(ByVal sender As Object, ByVal e As GradeMSACarcasseDataCompletedEventArgs)

    ''' <summary>
    ''' Handler type for the lot ID lookup by kill number.
    ''' </summary>
    Public Delegate Sub GetLotIDFromKillNumberCompletedEventHandler(ByVal sender As Object, ByVal e As GetLotIDFromKillNumberCompletedEventArgs)

    ''' <summary>
    ''' The pieces lookup by transaction ID returns an Integer.
    ''' </summary>
    Public Delegate Sub GetPiecesFromTransactionIDCompletedEventHandler(ByVal sender As Object, ByVal e As GetPiecesFromTransactionIDCompletedEventArgs)

    Public Class GetPiecesFromTransactionIDCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As Integer
            Get
                Me.RaiseExceptionIfNecessary
                ' Follows the same Integer rules as the non-query result: a value out of range
                ' throws OverflowException, and Nothing gives 0.
                Return CType(Me.results(0), Integer)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' The lot ID lookup by kill number without a date returns a String.
    ''' </summary>
    Public Delegate Sub GetLotIDNoDateFromKillNumberCompletedEventHandler(ByVal sender As Object, ByVal e As GetLotIDNoDateFromKillNumberCompletedEventArgs)

    Public Class GetLotIDNoDateFromKillNumberCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As String
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0), String)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Lot data verification answers with a Boolean.
    ''' </summary>
    Public Delegate Sub VerifyLotDataCompletedEventHandler(ByVal sender As Object, ByVal e As VerifyLotDataCompletedEventArgs)

    Public Class VerifyLotDataCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As Boolean
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0), Boolean)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' The lot MSA data fetch delivers its data as a String.
    ''' </summary>
    Public Delegate Sub GetLotMSADataCompletedEventHandler(ByVal sender As Object, ByVal e As GetLotMSADataCompletedEventArgs)

    Public Class GetLotMSADataCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As String
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0), String)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' The lot MSA data save reports a Boolean.
    ''' </summary>
    Public Delegate Sub SaveLotMSADataCompletedEventHandler(ByVal sender As Object, ByVal e As SaveLotMSADataCompletedEventArgs)

    Public Class SaveLotMSADataCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As Boolean
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0), Boolean)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' The carcass MSA data save reports a Boolean.
    ''' </summary>
    Public Delegate Sub SaveCarcassMSADataCompletedEventHandler(ByVal sender As Object, ByVal e As SaveCarcassMSADataCompletedEventArgs)

    Public Class SaveCarcassMSADataCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As Boolean
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0), Boolean)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' The products data table sync returns a String, like the data set sync.
    ''' </summary>
    Public Delegate Sub Sync_Products_DataTableCompletedEventHandler(ByVal sender As Object, ByVal e As Sync_Products_DataTableCompletedEventArgs)

    Public Class Sync_Products_DataTableCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As String
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0), String)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' The single product query returns a StockLevel.
    ''' </summary>
    Public Delegate Sub QueryProductCompletedEventHandler(ByVal sender As Object, ByVal e As QueryProductCompletedEventArgs)

    Public Class QueryProductCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As StockLevel
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0), StockLevel)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' The multiple products query returns an array of StockLevel.
    ''' </summary>
    Public Delegate Sub QueryProductsMultipleCompletedEventHandler(ByVal sender As Object, ByVal e As QueryProductsMultipleCompletedEventArgs)

    Public Class QueryProductsMultipleCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As StockLevel()
            Get
                Me.RaiseExceptionIfNecessary
                ' As with the String array result, the stored value must already be a StockLevel
                ' array; a mixed Object array is not converted.
                Return CType(Me.results(0), StockLevel())
            End Get
        End Property
    End Class

    ''' <summary>
    ''' The gift card query by ID returns a RemoteGiftCard.
    ''' </summary>
    Public Delegate Sub QueryGiftCardByIDCompletedEventHandler(ByVal sender As Object, ByVal e As QueryGiftCardByIDCompletedEventArgs)

    Public Class QueryGiftCardByIDCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As RemoteGiftCard
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0), RemoteGiftCard)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' The gift card query by code has the same RemoteGiftCard result as the query by ID.
    ''' </summary>
    Public Delegate Sub QueryGiftCardByCodeCompletedEventHandler(ByVal sender As Object, ByVal e As QueryGiftCardByCodeCompletedEventArgs)

    Public Class QueryGiftCardByCodeCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As RemoteGiftCard
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0), RemoteGiftCard)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion of the gift card activation.
    ''' </summary>
    Public Delegate Sub ActivateGiftCardCompletedEventHandler(ByVal sender As Object, ByVal e As ActivateGiftCardCompletedEventArgs)

    Public Class ActivateGiftCardCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As RemoteGiftCard
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0), RemoteGiftCard)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion of activation with a value.
    ''' </summary>
    Public Delegate Sub ActivateGiftCardWithValueCompletedEventHandler(ByVal sender As Object, ByVal e As ActivateGiftCardWithValueCompletedEventArgs)

    Public Class ActivateGiftCardWithValueCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As RemoteGiftCard
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0), RemoteGiftCard)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion of deducting value from a gift card.
    ''' </summary>
    Public Delegate Sub DeductValueFromGiftCardCompletedEventHandler(ByVal sender As Object, ByVal e As DeductValueFromGiftCardCompletedEventArgs)

    Public Class DeductValueFromGiftCardCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As RemoteGiftCard
            Get
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0), RemoteGiftCard)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Completion of adding value to a gift card.
    ''' </summary>
    Public Delegate Sub AddValueToGiftCardCompletedEventHandler(ByVal sender As Object, ByVal e As AddValueToGiftCardCompletedEventArgs)

    Public Class AddValueToGiftCardCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As RemoteGiftCard
            Get
                Me.RaiseExceptionIfNecessary
                ' Only the first element is read, and any further elements of the array are
                ' ignored.
                Return CType(Me.results(0), RemoteGiftCard)
            End Get
        End Property
    End Class

End Namespace
