Option Strict On
Option Explicit On

Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization
Imports PlantControlSystem.Service.DataContracts


Namespace PCSWS
    
    Partial Public Class PCSWebServices
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        '''<remarks/>
        Public Event GetCarcassMSADataCompleted As GetCarcassMSADataCompletedEventHandler
        
        '''<remarks/>
        Public Event CheckCarcassExistsCompleted As CheckCarcassExistsCompletedEventHandler
        
        '''<remarks/>
        Public Event GetCarcassWeightCompleted As GetCarcassWeightCompletedEventHandler
        
        '''<remarks/>
        Public Event GetGradedCountCompleted As GetGradedCountCompletedEventHandler
        
        '''<remarks/>
        Public Event UploadOrderPickedCompleted As UploadOrderPickedCompletedEventHandler
        
        '''<remarks/>
        Public Event SearchCustomerByStringCompleted As SearchCustomerByStringCompletedEventHandler
        
        '''<remarks/>
        Public Event InsertNewDeliveryCompleted As InsertNewDeliveryCompletedEventHandler
        
        '''<remarks/>
        Public Event InsertNewGoodsReceivedCompleted As InsertNewGoodsReceivedCompletedEventHandler
        
        '''<remarks/>
        Public Event InsertNewGoodsDespatchedCompleted As InsertNewGoodsDespatchedCompletedEventHandler
        
        '''<remarks/>
        Public Event InsertNewOrderCompleted As InsertNewOrderCompletedEventHandler
        
        '''<remarks/>
        Public Event InsertNewOrderWithDateCompleted As InsertNewOrderWithDateCompletedEventHandler
        
        '''<remarks/>
        Public Event ExecuteSQLStatementCompleted As ExecuteSQLStatementCompletedEventHandler
        
        '''<remarks/>
        Public Event ExecuteSQLStatementSMSCompleted As ExecuteSQLStatementSMSCompletedEventHandler
        
        '''<remarks/>
        Public Event UpdateDataSetCompleted As UpdateDataSetCompletedEventHandler
        
        '''<remarks/>
        Public Event GetDataSetCompleted As GetDataSetCompletedEventHandler
        
        '''<remarks/>
        Public Event GetDataSet2Completed As GetDataSet2CompletedEventHandler
        
        '''<remarks/>
        Public Event GetDataSetSMSCompleted As GetDataSetSMSCompletedEventHandler
        
        '''<remarks/>
        Public Event ExecuteNonQueryCompleted As ExecuteNonQueryCompletedEventHandler
        
        '''<remarks/>
        Public Event InsertNewPalletCompleted As InsertNewPalletCompletedEventHandler
        
        '''<remarks/>
        Public Event PrintPalletLabelCompleted As PrintPalletLabelCompletedEventHandler
        
        '''<remarks/>
        Public Event PrintBatchLabelCompleted As PrintBatchLabelCompletedEventHandler
        
        '''<remarks/>
        Public Event PrintCustomerLabelCompleted As PrintCustomerLabelCompletedEventHandler
        
    End Class
    
End Namespace
