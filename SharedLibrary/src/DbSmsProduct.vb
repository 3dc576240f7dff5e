Imports System.Data.SqlClient

''' <summary>
''' One row of the SMS [Product] table.
''' </summary>
Public Class DbSmsProduct
    Inherits DbRecordBase

    Public Property ProductID As Integer
    Public Property ProductPLUCode As String
    Public Property ProductAccountingCode As String
    Public Property ProductDescription As String
    Public Property ProductWebDescription As String
    Public Property ProductInactive As Boolean
    Public Property ProductWeightBased As Boolean
    Public Property ProductTax As Boolean?
    Public Property ProductTypeOrder As String
    Public Property ProductCypherType As String
    Public Property ProductCostPrice As Decimal?
    Public Property ProductPrice As Decimal?
    Public Property ProductPrice1 As Decimal?
    Public Property ProductPrice2 As Decimal?
    Public Property ProductPrice3 As Decimal?
    Public Property ProductPrice4 As Decimal?
    Public Property ProductPrice5 As Decimal?
    Public Property ProductPrice6 As Decimal?
    Public Property ProductPrice7 As Decimal?
    Public Property ProductPrice8 As Decimal?
    Public Property SpecieCode As Short?
    Public Property ProductTypeID As Integer?
    Public Property ProductLocationID As Integer?
    Public Property ProductCategoryID As Guid?
    Public Property ProductGroupID As Integer?
    Public Property ProductAreaID As Integer?
    Public Property ProductPackagingID As Integer?
    Public Property ProductCustomText1 As String
    Public Property ProductCustomText2 As String
    Public Property ProductCustomText3 As String
    Public Property ProductCustomText4 As String
    Public Property ProductCustomText5 As String
    Public Property ProductCustomerCode As String
    Public Property ProductEANBarcode As Long?
    Public Property ProductCurrentQTY As Decimal?
    Public Property ProductCurrentWeight As Decimal?
    Public Property ProductReplacementCode1 As String
    Public Property ProductReplacementCode2 As String
    Public Property ProductLastSyncBL As Date?
    Public Property ProductLastSyncBN As Date?
    Public Property ProductLastSyncFS As Date?
    Public Property IntegrationSystemProductSource As String
    Public Property IntegrationSystemProductID As String

    Public Shared Function LoadAllAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of List(Of DbSmsProduct))
        Return LoadListAsync(Of DbSmsProduct)("SELECT * FROM [Product]", scConnection, stTransaction)
    End Function

    Public Shared Function LoadAllActiveAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of List(Of DbSmsProduct))
        Return LoadListAsync(Of DbSmsProduct)("SELECT * FROM [Product] WHERE [ProductInactive] = 0", scConnection, stTransaction)
    End Function

    Public Function SaveAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task
        Return SaveRecordAsync("Product", "ProductID", True, scConnection, stTransaction)
    End Function

    ''' <summary>Inserts the new products and updates the others.</summary>
    Public Shared Async Function SaveAsync(lstProducts As List(Of DbSmsProduct), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task
        For Each pProduct In lstProducts
            Await pProduct.SaveRecordAsync("Product", "ProductID", True, scConnection, stTransaction)
        Next
    End Function

    Public Shared Function LoadAllActiveAsync(blnActive As Boolean, scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of List(Of DbSmsProduct))
        Return LoadListAsync(Of DbSmsProduct)("SELECT * FROM [Product] WHERE [ProductInactive] = @Inactive", scConnection, stTransaction, CreateParam("@Inactive", Not blnActive))
    End Function

End Class
