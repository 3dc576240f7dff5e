' Defines a SOAP-over-HTTP client class, built on SoapHttpClientProtocol and bound to the
' PCSWebServicesSoap binding, with one completion callback field per remote operation and a public
' completion event for many of them, for the asynchronous call pattern. The constructor points the
' client at a default service address and decides whether default credentials apply. The shadowed
' Url and UseDefaultCredentials properties share the useDefaultCredentialsSetExplicitly flag.
' Because of that flag, credentials that were switched on automatically are switched off when the
' address moves away from a local one, while a credential choice made by the caller is left as it
' is.
Option Strict Off
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace PCSWS
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="PCSWebServicesSoap", [Namespace]:="http://tempuri.org//PCSWebServices")>  _
    Partial Public Class PCSWebServices
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Each of these SendOrPostCallback fields is paired by name with one remote operation and
        ''' holds the callback for that operation's asynchronous completion; none is assigned in the
        ''' constructor, so each starts as Nothing.
        ''' </summary>
        Private AboutOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetDateTimeOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GradeMSACarcasseDataOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetLotIDFromKillNumberOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetPiecesFromTransactionIDOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetLotIDNoDateFromKillNumberOperationCompleted As System.Threading.SendOrPostCallback
        
        Private VerifyLotDataOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetLotMSADataOperationCompleted As System.Threading.SendOrPostCallback
        
        Private SaveLotMSADataOperationCompleted As System.Threading.SendOrPostCallback
        
        Private SaveCarcassMSADataOperationCompleted As System.Threading.SendOrPostCallback
        
        Private SaveCarcassBoningGroupOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetCarcassMSADataOperationCompleted As System.Threading.SendOrPostCallback
        
        Private CheckCarcassExistsOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetCarcassWeightOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetGradedCountOperationCompleted As System.Threading.SendOrPostCallback
        
        Private UploadOrderPickedOperationCompleted As System.Threading.SendOrPostCallback
        
        Private SearchCustomerByStringOperationCompleted As System.Threading.SendOrPostCallback
        
        Private InsertNewDeliveryOperationCompleted As System.Threading.SendOrPostCallback
        
        Private InsertNewGoodsReceivedOperationCompleted As System.Threading.SendOrPostCallback
        
        Private InsertNewGoodsDespatchedOperationCompleted As System.Threading.SendOrPostCallback
        
        Private InsertNewOrderOperationCompleted As System.Threading.SendOrPostCallback
        
        Private InsertNewOrderWithDateOperationCompleted As System.Threading.SendOrPostCallback
        
        Private ExecuteSQLStatementOperationCompleted As System.Threading.SendOrPostCallback
        
        Private ExecuteSQLStatementSMSOperationCompleted As System.Threading.SendOrPostCallback
        
        Private UpdateDataSetOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetDataSetOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetDataSet2OperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetDataSetSMSOperationCompleted As System.Threading.SendOrPostCallback
        
        Private ExecuteNonQueryOperationCompleted As System.Threading.SendOrPostCallback
        
        Private InsertNewPalletOperationCompleted As System.Threading.SendOrPostCallback
        
        Private PrintPalletLabelOperationCompleted As System.Threading.SendOrPostCallback
        
        Private PrintBatchLabelOperationCompleted As System.Threading.SendOrPostCallback
        
        Private PrintCustomerLabelOperationCompleted As System.Threading.SendOrPostCallback
        
        Private CalcPalletTotalsOperationCompleted As System.Threading.SendOrPostCallback
        
        Private InsertBoningRoomTransactionLimitedOperationCompleted As System.Threading.SendOrPostCallback
        
        Private ProcessGoodsReceivedOperationCompleted As System.Threading.SendOrPostCallback
        
        Private ProcessGoodsDespatchedOperationCompleted As System.Threading.SendOrPostCallback
        
        Private ProcessSubOperationOperationCompleted As System.Threading.SendOrPostCallback
        
        Private SMSPrintCustomerOrderDetailsOperationCompleted As System.Threading.SendOrPostCallback
        
        Private CheckNLISExceptionsOperationCompleted As System.Threading.SendOrPostCallback
        
        Private UpdateProductLevelCountOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetProductDateOperationCompleted As System.Threading.SendOrPostCallback
        
        Private DownloadTablesLotInformationOperationCompleted As System.Threading.SendOrPostCallback
        
        Private UploadNewMobileOrdersOperationCompleted As System.Threading.SendOrPostCallback
        
        Private UploadFixedCustomerOrderOperationCompleted As System.Threading.SendOrPostCallback
        
        Private CheckNLISExceptionsKnockingBoxOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' The last operation callback; the group ends here and the credential flag follows.
        ''' </summary>
        Private Sync_Products_DatasetOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Is False when UseDefaultCredentials was turned on only by the constructor's
        ''' local-address check, and True once credentials are fixed, so the Url setter knows
        ''' whether it may clear them.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        ''' <summary>
        ''' The order of steps matters: the address is set first so the local check sees it, and
        ''' then credentials are chosen.
        ''' </summary>
        Public Sub New()
            MyBase.New
            ' Goes through the shadowed Url setter below rather than MyBase.Url, so the credential
            ' rule in that setter runs here too.
            Me.Url = "http://localhost/PCSWebService/PCSWebServices.asmx"
            ' Credentials are switched on automatically only when IsLocalFileSystemWebService
            ' reports True for the new address.
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                Me.UseDefaultCredentials = true
                ' Must come after the line above, because the shadowed setter has just set the
                ' flag to True; resetting it marks the credentials as automatic, so a later move
                ' to a non-local address can clear them.
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                ' For a non-local starting address the current credential setting counts as
                ' explicit, so later Url changes never touch it.
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        ''' <summary>
        ''' Shadows the base Url so that changing the address can undo automatically enabled
        ''' credentials.
        ''' </summary>
        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                ' All three must hold: the old address was local, credentials were not set
                ' explicitly, and the new address is not local. Example: after construction with a
                ' local address (flag False), setting a non-local Url clears credentials; setting
                ' a local Url again does not turn them back on, since the old address is no longer
                ' local.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    ' Writes to MyBase rather than to the shadowed property, so the flag stays
                    ' False and is not marked explicit.
                    MyBase.UseDefaultCredentials = false
                End If
                ' The base address is replaced only after the check, because the check has to read
                ' the old value through MyBase.Url.
                MyBase.Url = value
            End Set
        End Property
        
        ''' <summary>
        ''' Shadows the base property so that any assignment by a caller is recorded as an explicit
        ''' choice.
        ''' </summary>
        Public Shadows Property UseDefaultCredentials() As Boolean
            Get
                Return MyBase.UseDefaultCredentials
            End Get
            Set
                MyBase.UseDefaultCredentials = value
                ' Every assignment sets the flag, even one that repeats the current value, and
                ' from then on Url changes leave credentials unchanged.
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        ''' <summary>
        ''' Each completion event is typed by its matching CompletedEventHandler delegate and is
        ''' paired by name with one callback field above.
        ''' </summary>
        Public Event AboutCompleted As AboutCompletedEventHandler
        
        Public Event GetDateTimeCompleted As GetDateTimeCompletedEventHandler
        
        Public Event GradeMSACarcasseDataCompleted As GradeMSACarcasseDataCompletedEventHandler
        
        Public Event GetLotIDFromKillNumberCompleted As GetLotIDFromKillNumberCompletedEventHandler
        
        Public Event GetPiecesFromTransactionIDCompleted As GetPiecesFromTransactionIDCompletedEventHandler
        
        Public Event GetLotIDNoDateFromKillNumberCompleted As GetLotIDNoDateFromKillNumberCompletedEventHandler
        
        Public Event VerifyLotDataCompleted As VerifyLotDataCompletedEventHandler
        
        Public Event GetLotMSADataCompleted As GetLotMSADataCompletedEventHandler
        
        Public Event SaveLotMSADataCompleted As SaveLotMSADataCompletedEventHandler
        
        Public Event SaveCarcassMSADataCompleted As SaveCarcassMSADataCompletedEventHandler
        
        ''' <summary>
        ''' The last declared completion event; for the callback fields from GetCarcassMSAData
        ''' onward, no event is declared in this class.
        ''' </summary>
        Public Event SaveCarcassBoningGroupCompleted As SaveCarcassBoningGroupCompletedEventHandler
        
    End Class
    
End Namespace
