Imports System.Data.SqlClient

''' <summary>
''' One row of the PCS [Product] table.
''' </summary>
Public Class DbPcsProduct
    Inherits DbRecordBase

    Public Property fldProductCode As String
    Public Property fldProductDescription As String
    Public Property fldProductEANBarcode As Long
    Public Property fldProductCustCode As String
    Public Property fldProductAccountingCode As String
    Public Property fldProductActive As Boolean
    Public Property fldProductGeneralStatement As String
    Public Property fldProductWeightBased As Boolean
    Public Property fldProductOrderType As String
    Public Property fldProductRetailReadyDescription As String
    Public Property fldGradeCode As String
    Public Property fldSpecieCode As Short?
    Public Property fldPackageCode As String
    Public Property fldProductTypeID As Integer?
    Public Property fldProductLocationID As Long?
    Public Property fldProductCustom1 As String
    Public Property fldProductCustom2 As String
    Public Property fldProductCustom3 As String
    Public Property fldProductCustom4 As String
    Public Property fldProductCustom5 As String
    Public Property fldProductCustomText1 As String
    Public Property fldProductCustomText2 As String
    Public Property fldProductEnterPieces As Boolean
    Public Property fldProductUseExpiry As Boolean
    Public Property fldProductFrozen As Boolean?
    Public Property fldProductPrice As Decimal?
    Public Property fldProductTax As Boolean?
    Public Property fldProductLevel As Decimal?
    Public Property fldProductLevelWeight As Decimal?
    Public Property fldProductLastWarning As Date?
    Public Property fldProductLastPrint As Date?
    Public Property fldProductNutritionServes As Decimal?
    Public Property fldProductNutritionSize As Decimal?
    Public Property fldProductNutritionEnergy As Decimal?
    Public Property fldProductNutritionProtein As Decimal?
    Public Property fldProductNutritionFat As Decimal?
    Public Property fldProductNutritionFatTotal As Decimal?
    Public Property fldProductNutritionCarbTotal As Decimal?
    Public Property fldProductNutritionSugars As Decimal?
    Public Property fldProductNutritionSodium As Decimal?
    Public Property fldProductNutritionPotassium As Decimal?
    Public Property fldProductNutritionIngredients As String
    Public Property fldProductNutritionAllergens As String
    Public Property fldModifiedDate As Date?
    Public Property ProductExternalSyncSource As String
    Public Property ProductExternalSyncID As String

    Public Shared Function LoadAllAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of List(Of DbPcsProduct))
        Return LoadListAsync(Of DbPcsProduct)("SELECT * FROM [Product]", scConnection, stTransaction)
    End Function

    Public Shared Function LoadAll(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As List(Of DbPcsProduct)
        Return LoadList(Of DbPcsProduct)("SELECT * FROM [Product]", scConnection, stTransaction)
    End Function

    Public Function SaveAsync(scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task
        Return SaveRecordAsync("Product", "fldProductCode", False, scConnection, stTransaction)
    End Function

    ''' <summary>Inserts the new products and updates the others, by product code.</summary>
    Public Shared Async Function SaveAsync(lstProducts As List(Of DbPcsProduct), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task
        For Each pProduct In lstProducts
            Await pProduct.SaveRecordAsync("Product", "fldProductCode", False, scConnection, stTransaction)
        Next
    End Function

End Class
