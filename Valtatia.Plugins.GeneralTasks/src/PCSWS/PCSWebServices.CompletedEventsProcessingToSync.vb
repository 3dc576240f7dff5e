' Declares the public completion events of a SOAP web service client class, one per operation,
' each typed by a delegate whose name is the event name followed by EventHandler. Because the
' class inherits SoapHttpClientProtocol, its instances call XML web service methods over HTTP, and
' callers subscribe to these events with Handles or AddHandler.
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace PCSWS

    Partial Public Class PCSWebServices
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol

        ''' <summary>
        ''' Each event takes its signature from its delegate type, so a subscribed handler must
        ''' match that delegate's parameters exactly.
        ''' </summary>
        Public Event CalcPalletTotalsCompleted As CalcPalletTotalsCompletedEventHandler

        Public Event InsertBoningRoomTransactionLimitedCompleted As InsertBoningRoomTransactionLimitedCompletedEventHandler

        Public Event ProcessGoodsReceivedCompleted As ProcessGoodsReceivedCompletedEventHandler

        Public Event ProcessGoodsDespatchedCompleted As ProcessGoodsDespatchedCompletedEventHandler

        Public Event ProcessSubOperationCompleted As ProcessSubOperationCompletedEventHandler

        Public Event SMSPrintCustomerOrderDetailsCompleted As SMSPrintCustomerOrderDetailsCompletedEventHandler

        Public Event CheckNLISExceptionsCompleted As CheckNLISExceptionsCompletedEventHandler

        Public Event UpdateProductLevelCountCompleted As UpdateProductLevelCountCompletedEventHandler

        Public Event GetProductDateCompleted As GetProductDateCompletedEventHandler

        Public Event DownloadTablesLotInformationCompleted As DownloadTablesLotInformationCompletedEventHandler

        Public Event UploadNewMobileOrdersCompleted As UploadNewMobileOrdersCompletedEventHandler

        Public Event UploadFixedCustomerOrderCompleted As UploadFixedCustomerOrderCompletedEventHandler

        Public Event CheckNLISExceptionsKnockingBoxCompleted As CheckNLISExceptionsKnockingBoxCompletedEventHandler

        ''' <summary>
        ''' Events with no subscribers are Nothing, and raising them does nothing.
        ''' </summary>
        Public Event Sync_Products_DatasetCompleted As Sync_Products_DatasetCompletedEventHandler

    End Class

End Namespace
