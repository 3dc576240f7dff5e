' Copies supplier, customer and product master data from the ArrowTencia database into the PCS and
' SMS databases, and exports picked orders from SMS as one CSV file per order. The constructor
' reads the ArrowTencia connection string and the export folder from SMS configuration, so every
' later method depends on that lookup. Each private Get function opens its own connection, fills a
' DataTable or DataSet and wraps any failure in an ApplicationException. The public Import
' functions pass non-empty results on to the PCS and SMS helper classes, and ImportData chooses
' which imports run from the optional "synctype" parameter.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.IO
Imports Valtatia.Plugins.PlantControlSystem
Imports Valtatia.Plugins.SMSWinForm
Imports Valtatia.Logging


''' <summary>
''' Pulls master data from the ArrowTencia accounting database into the PCS and SMS databases,
''' and writes picked orders out as CSV shipment files. Every query is restricted to company
''' code RENRABEX.
''' </summary>
Public Class clsArrowTenciaHelpers
    ''' <summary>
    ''' Matched against the "synctype" parameter in ImportData; SalesOrder and All have no case of
    ''' their own there and run the product, customer and supplier imports.
    ''' </summary>
    Public Enum SyncType
        All
        Product
        Customer
        Supplier
        SalesOrder
        AutoPickFrozenItem
    End Enum

    Private m_strErrorMsg As String = ""
    Private m_strConnectionString_PCS As String = ""
    Private m_strConnectionString_SMS As String = ""
    ''' <summary>
    ''' Filled by LoadArrowTenciaConfiguration; every Get function opens a fresh connection with it.
    ''' </summary>
    Private m_strConnectionString_ArrowTencia As String = ""
    ''' <summary>
    ''' Optional job parameters; Nothing is treated the same as a missing "synctype" key.
    ''' </summary>
    Private m_dicParameters As Dictionary(Of String, String) = Nothing

    ''' <summary>
    ''' Starts as All and is overwritten only by a successful parse, so a value that fails to parse
    ''' keeps whatever this instance already held.
    ''' </summary>
    Private m_enSyncType As SyncType = SyncType.All
    ''' <summary>
    ''' Target folder for ExportShipments, read from SMS configuration with an empty default.
    ''' </summary>
    Private m_strExportShipmentFolder As String = ""

#Region "Constructors"
    ''' <summary>
    ''' Opens an SMS connection right away, so construction throws if the SMS database cannot be
    ''' reached, before any import is tried.
    ''' </summary>
    Public Sub New(ByVal strPCSConnection As String, ByVal strSMSConnection As String, Optional ByVal dicParameters As Dictionary(Of String, String) = Nothing)
        m_strConnectionString_PCS = strPCSConnection
        m_strConnectionString_SMS = strSMSConnection
        m_dicParameters = dicParameters

        LoadArrowTenciaConfiguration()
    End Sub
#End Region

    ''' <summary>
    ''' Both settings are read over one short-lived SMS connection; a missing key yields the empty
    ''' default passed here.
    ''' </summary>
    Private Sub LoadArrowTenciaConfiguration()
        Using sqlConn As New SqlConnection(m_strConnectionString_SMS)
            sqlConn.Open()
            m_strConnectionString_ArrowTencia = clsSMSConfig.GetValue(sqlConn, "SQLConnectionArrowTencia", "")
            m_strExportShipmentFolder = clsSMSConfig.GetValue(sqlConn, "EDIArrowTenciaExportFolder", "")

            sqlConn.Close()
        End Using
    End Sub

    ''' <summary>
    ''' A blank or whitespace-only code returns every supplier not flagged 'D', and a non-blank code
    ''' adds a parameterized filter on CREDITOR_CODE. The clause and its parameter are added under
    ''' the same test and must be changed together.
    ''' </summary>
    Private Function GetArrowTenciaSuppliers(ByVal Optional strSupplierCode As String = "") As DataTable
        Dim dtResult As DataTable = Nothing
        Try
            Dim strSQL As String = "SELECT Distinct [CREDITOR_CODE] AS [SupplierCode], [CREDITOR_NAME] AS [SupplierName] , [ADDRESS_1] AS [SupplierAddress], [ADDRESS_3] AS [SupplierCity], [ADDRESS_4] AS [SupplierState], [POSTCODE] AS [SupplierPostCode] , [GENERAL_CONTACT] AS [SupplierContact1], [GENERAL_PHONE_NBR] AS [SupplierTel], [GENERAL_FAX_NBR] AS [SupplierFax], [GENERAL_EMAIL] AS [SupplierEmail], [ABN_VAT_NBR] AS [SupplierABN]  FROM [CRS_MASTER] WHERE COMPANY_CODE='RENRABEX' AND DELETE_CREDITOR <>'D'"
            If (strSupplierCode.Trim.Length > 0) Then
                strSQL &= " AND [CREDITOR_CODE] =@SupplierCode"
            End If

            Using sqlConn As New SqlConnection(m_strConnectionString_ArrowTencia)
                sqlConn.Open()

                Using sqlCmd As SqlCommand = SqlCommandFactory.Create(strSQL, sqlConn, Nothing)
                    If (strSupplierCode.Trim.Length > 0) Then
                        sqlCmd.Parameters.Add(New SqlParameter("@SupplierCode", strSupplierCode))
                    End If

                    Using sqlAdapter As New SqlDataAdapter(sqlCmd)
                        dtResult = New DataTable("Suppliers")
                        sqlAdapter.Fill(dtResult)
                    End Using
                End Using

                sqlConn.Close()
            End Using
        Catch ex As Exception
            ' The original exception is kept as InnerException, and the message names the source
            ' table for the log.
            Throw New ApplicationException("clsArrowTenciaHelper.GetArrowTenciaSuppliers: Error retrieving data from table ""CRS_MASTER"": " + ex.Message, ex)
        End Try

        Return dtResult
    End Function

    Private Function GetArrowTenciaCustomers(ByVal Optional strCustomerCode As String = "") As DataTable
        Dim dtResult As DataTable = Nothing
        Try
            ' The derived table joins each customer's invoice email addresses (FORM_CODE 'I') into
            ' one comma-separated string, so each customer still yields one row, and customers
            ' without such addresses get NULL. Only customers with INACTIVE_FLAG 'N' are returned,
            ' each with a fixed pricing level of 1.
            Dim strSQL As String = "SELECT   [DRS_MASTER].CUSTOMER_CODE As [CompanyCode] , CUSTOMER_NAME AS [CompanyName] , ADDRESS_1 , ADDRESS_2 , ADDRESS_3 , ADDRESS_4 , POSTCODE , DELIVERY_NAME , DELIVERY_ADDRESS_1 , DELIVERY_ADDRESS_2 , DELIVERY_ADDRESS_3 , DELIVERY_ADDRESS_4 , DELIVERY_POSTCODE , GENERAL_CONTACT As [CompanyContact] , GENERAL_PHONE_NBR As [CompanyTel] , GENERAL_MOBILE_NBR As [CompanyMobile] , tbInvoiceEmails.EMAIL_ADDRESS AS [CompanyEmailAddress] , ABN_VAT_NBR AS [CompanyABN] , INACTIVE_FLAG , 1 AS [CompanyPricingLevel] , AREA_CODE AS [CompanyTruckRunNo] , USER_FIELD_3 AS [HasCompanyDiscount] , USER_FIELD_4 AS [CompanyDiscountPercentage] , USER_FIELD_10 AS [CompanyNote] , PAYMENT_TERMS , PAYMENT_DAYS FROM DRS_MASTER LEFT JOIN (SELECT CUSTOMER_CODE, STRING_AGG(EMAIL_ADDRESS,', ') AS [EMAIL_ADDRESS]       FROM [DRS_EMAIL_INVOICE]        WHERE FORM_CODE='I'       GROUP BY CUSTOMER_CODE       ) AS tbInvoiceEmails ON [DRS_MASTER].CUSTOMER_CODE= tbInvoiceEmails.CUSTOMER_CODE WHERE COMPANY_CODE='RENRABEX' AND INACTIVE_FLAG='N'"
            If (strCustomerCode.Trim.Length > 0) Then
                strSQL &= " AND  [DRS_MASTER].CUSTOMER_CODE=@CompanyCode"
            End If

            Using sqlConn As New SqlConnection(m_strConnectionString_ArrowTencia)
                sqlConn.Open()

                Using sqlCmd As SqlCommand = SqlCommandFactory.Create(strSQL, sqlConn, Nothing)
                    If (strCustomerCode.Trim.Length > 0) Then
                        sqlCmd.Parameters.Add(New SqlParameter("@CompanyCode", strCustomerCode))
                    End If

                    Using sqlAdapter As New SqlDataAdapter(sqlCmd)
                        dtResult = New DataTable("Customers")
                        sqlAdapter.Fill(dtResult)
                    End Using
                End Using

                sqlConn.Close()
            End Using
        Catch ex As Exception
            Throw New ApplicationException("clsArrowTenciaHelper.GetArrowTenciaCustomers: Error retrieving data from table ""DRS_MASTER"": " + ex.Message, ex)
        End Try

        Return dtResult
    End Function


    Private Function GetArrowTenciaProducts(ByVal Optional strProductCode As String = "") As DataTable
        Dim dtResult As DataTable = Nothing
        Try
            ' The barcode column is 100000000000 plus UNIQUE_ID, so UNIQUE_ID 42 gives
            ' 100000000042. ProductTax is set when SALES_TAX_TYPE is 'Y', and ProductWeightBase
            ' when the unit is 'KG'. The WHERE clause also filters on the subcategory row's
            ' company code, so products with no matching subcategory row are left out despite the
            ' LEFT JOIN.
            Dim strSQL As String = "SELECT [STK_MASTER].[UNIQUE_ID] AS [ID] ,[STK_MASTER].[STOCK_CODE] AS [ProductCode] ,[STK_MASTER].[STOCK_DESCRIPTION_1] AS [Description] ,[STK_MASTER].[STOCK_DESCRIPTION_2] AS [ExtendedDescription] ,(100000000000 + [STK_MASTER].[UNIQUE_ID]) AS [ProductEANBarcode] ,[STK_MASTER].[SELL_PRICE_1] AS [ProductPrice] ,[STK_MASTER].[SELL_PRICE_1] AS [PriceLvl1] ,[STK_MASTER].[SELL_PRICE_2] AS [PriceLvl2] ,[STK_MASTER].[SELL_PRICE_3] AS [PriceLvl3] ,[STK_MASTER].[SELL_PRICE_4] AS [PriceLvl4] ,[STK_MASTER].[SELL_PRICE_5] AS [PriceLvl5] ,[STK_MASTER].[SELL_PRICE_6] AS [PriceLvl6] ,[STK_MASTER].[LAST_COST] AS [ProductCost] ,[STK_MASTER].[UNIT_OF_MEASURE] AS [ProductUOM] ,[STK_MASTER].[USER_FIELD_1] AS [ProductStorageLocationCode] ,[STK_MASTER].SUB_CATEGORY AS [ProductCategoryCode] ,[STK_SUBCAT_NAMES].[DESCRIPTION] AS [ProductCategoryDesc] ,CASE WHEN [STK_MASTER].[SALES_TAX_TYPE] ='Y' THEN CAST(1 AS BIT) ELSE CAST(0 AS BIT) END AS [ProductTax]  ,CASE WHEN [STK_MASTER].[UNIT_OF_MEASURE] ='KG' THEN CAST(1 AS BIT) ELSE CAST(0 AS BIT) END AS [ProductWeightBase]  ,CAST(1 AS BIT) AS [IsActive] ,CAST(1 AS BIT) AS [IsTraceable] FROM [STK_MASTER] LEFT JOIN [STK_SUBCAT_NAMES] ON [STK_MASTER].SUB_CATEGORY = [STK_SUBCAT_NAMES].[SUB_CATEGORY]  WHERE [STK_MASTER].COMPANY_CODE='RENRABEX' AND [STK_SUBCAT_NAMES].COMPANY_CODE='RENRABEX'"
            If (strProductCode.Trim.Length > 0) Then
                strSQL &= " AND [STK_MASTER].[STOCK_CODE]=@ProductCode"
            End If

            Using sqlConn As New SqlConnection(m_strConnectionString_ArrowTencia)
                sqlConn.Open()

                Using sqlCmd As SqlCommand = SqlCommandFactory.Create(strSQL, sqlConn, Nothing)
                    If (strProductCode.Trim.Length > 0) Then
                        sqlCmd.Parameters.Add(New SqlParameter("@ProductCode", strProductCode))
                    End If

                    Using sqlAdapter As New SqlDataAdapter(sqlCmd)
                        dtResult = New DataTable("STK_MASTER")
                        sqlAdapter.Fill(dtResult)
                    End Using
                End Using

                sqlConn.Close()
            End Using
        Catch ex As Exception
            Throw New ApplicationException("clsArrowTenciaHelper.GetArrowTenciaProducts: Error retrieving data from table ""STK_MASTER"": " + ex.Message, ex)
        End Try

        Return dtResult
    End Function

    ''' <summary>
    ''' Returns distinct category code and description pairs for the company, with no code filter.
    ''' </summary>
    Private Function GetArrowTenciaProductCategories() As DataTable
        Dim dtResult As DataTable = Nothing
        Try
            Dim strSQL As String = "SELECT DISTINCT STOCK_CATEGORY As [CategoryCode], [DESCRIPTION] AS [CategoryDescription]"
            strSQL &= " FROM STK_CAT_NAMES"
            strSQL &= " WHERE COMPANY_CODE='RENRABEX'"

            Using sqlConn As New SqlConnection(m_strConnectionString_ArrowTencia)
                sqlConn.Open()

                Using sqlCmd As SqlCommand = SqlCommandFactory.Create(strSQL, sqlConn, Nothing)
                    Using sqlAdapter As New SqlDataAdapter(sqlCmd)
                        dtResult = New DataTable("Customers")
                        sqlAdapter.Fill(dtResult)
                    End Using
                End Using

                sqlConn.Close()
            End Using
        Catch ex As Exception
            Throw New ApplicationException("clsArrowTenciaHelper.GetArrowTenciaProductCategories: Error retrieving data from table ""STK_CAT_NAMES"": " + ex.Message, ex)
        End Try

        Return dtResult
    End Function

    Private Function GetArrowTenciaProductSubCategories() As DataTable
        Dim dtResult As DataTable = Nothing
        Try
            Dim strSQL As String = "SELECT DISTINCT SUB_CATEGORY As [CategoryCode], [DESCRIPTION] AS [CategoryDescription]"
            strSQL &= " FROM STK_SUBCAT_NAMES"
            strSQL &= " WHERE COMPANY_CODE='RENRABEX'"

            Using sqlConn As New SqlConnection(m_strConnectionString_ArrowTencia)
                sqlConn.Open()

                Using sqlCmd As SqlCommand = SqlCommandFactory.Create(strSQL, sqlConn, Nothing)
                    Using sqlAdapter As New SqlDataAdapter(sqlCmd)
                        dtResult = New DataTable("STK_SUBCAT_NAMES")
                        sqlAdapter.Fill(dtResult)
                    End Using
                End Using

                sqlConn.Close()
            End Using
        Catch ex As Exception
            Throw New ApplicationException("clsArrowTenciaHelper.GetArrowTenciaProductSubCategories: Error retrieving data from table ""STK_SUBCAT_NAMES"": " + ex.Message, ex)
        End Try

        Return dtResult
    End Function

    ''' <summary>
    ''' Fills one DataSet over one connection: "Orders" first, then "OrderDetails" for those orders.
    ''' The cutoff is midnight of today minus intHistoryDay days, and only delivery dates strictly
    ''' after it pass; with 3, deliveries after midnight three days before today are kept. Only area
    ''' '7' orders that have a SEARCH_KEY are included, newest order date first.
    ''' </summary>
    Private Function GetArrowTenciaSalesOrders(ByVal intHistoryDay As Integer) As DataSet
        Dim dtsResult As New DataSet
        Try
            Dim strSQL As String = "SELECT REFERENCE_NBR As [OrderID] ,CUSTOMER_ORDER AS [OrderNo] ,CUSTOMER_CODE As [CompanyCode] ,SEARCH_KEY AS [CompanyName] ,ORDER_DATE AS [OrderDate] ,STATUS_FLAG AS [OrderStatus] ,DELIVERY_DATE AS [DeliveryDate] ,DELIVERY_NAME AS [OrderDeliveryCompanyName] ,DELIVERY_NOTE_1 AS [OrderDeliveryAddress1] ,DELIVERY_NOTE_2 AS [OrderDeliveryAddress2] ,DELIVERY_NOTE_3 AS [OrderDeliveryCity] ,DELIVERY_NOTE_4 AS [OrderDeliveryState] ,DELIVERY_POSTCODE AS [OrderDeliveryPostcode] FROM SOR_MASTER WHERE SEARCH_KEY IS NOT NULL AND COMPANY_CODE='RENRABEX' AND AREA_CODE='7' AND DELIVERY_DATE > @OrderDate ORDER BY ORDER_DATE DESC"

            Using sqlConn As New SqlConnection(m_strConnectionString_ArrowTencia)
                sqlConn.Open()

                Using sqlCmd As SqlCommand = SqlCommandFactory.Create(strSQL, sqlConn, Nothing)
                    sqlCmd.Parameters.Add(New SqlParameter("@OrderDate", Date.Now.Date.AddDays(-1 * intHistoryDay)))

                    Using sqlAdapter As New SqlDataAdapter(sqlCmd)
                        sqlAdapter.Fill(dtsResult, "Orders")
                    End Using
                End Using

                Dim lstOrderNo As New List(Of String)
                For Each dtRow As DataRow In dtsResult.Tables("Orders").Rows
                    lstOrderNo.Add(dtRow("OrderID"))
                Next

                ' When no order matches, no "OrderDetails" table is added, so callers must check
                ' that the table exists before reading it.
                If (lstOrderNo.Count > 0) Then
                    ' Load order lines
                    strSQL = "SELECT LINE_NBR As [LineNo] , REFERENCE_NBR AS [OrderID] , STOCK_CODE As [ItemCode] , DESCRIPTION As [ItemDescription] , ORIGINAL_ORDER_QTY AS [Quantity] , SELL_PRICE AS [Price] , LINE_STATUS AS [OrderLineStatus] FROM SOR_LINES WHERE REFERENCE_NBR IN ('" + String.Join("','", lstOrderNo.Select(Function(x) x.Replace("'", "''"))) + "') ORDER BY REFERENCE_NBR, LINE_NBR"
                    Using sqlCmd2 As SqlCommand = SqlCommandFactory.Create(strSQL, sqlConn, Nothing)
                        Using sqlAdapter As New SqlDataAdapter(sqlCmd2)
                            sqlAdapter.Fill(dtsResult, "OrderDetails")
                        End Using
                    End Using
                End If

                sqlConn.Close()
            End Using
        Catch ex As Exception
            Throw New ApplicationException("clsArrowTenciaHelper.GetArrowTenciaSalesOrders: Error retrieving data from table ""SOR_MASTER"": " + ex.Message, ex)
        End Try

        Return dtsResult
    End Function

    ''' <summary>
    ''' With no dictionary, no "synctype" key, or the value All or SalesOrder, products, customers
    ''' and suppliers are imported in that order. Enum.Parse is case-sensitive here and also accepts
    ''' numbers. "Customer" or "2" selects the customer import. "customer" fails, the error is
    ''' ignored, and the current m_enSyncType decides. Every call passes an empty code, so each
    ''' import covers its whole table.
    ''' </summary>
    Public Sub ImportData()
        If (Not m_dicParameters Is Nothing AndAlso m_dicParameters.ContainsKey("synctype")) Then
            Try
                m_enSyncType = [Enum].Parse(GetType(SyncType), m_dicParameters("synctype").Trim())
            Catch ex As Exception
            End Try

            Select Case (m_enSyncType)
                Case SyncType.Product
                    ImportProducts(Nothing, "")
                Case SyncType.Customer
                    ImportCustomers(Nothing, "")
                Case SyncType.Supplier
                    ImportSuppliers(Nothing, "")
                Case SyncType.AutoPickFrozenItem
                    AutoPickFrozenItem(Nothing)
                Case Else
                    ImportProducts(Nothing, "")
                    ImportCustomers(Nothing, "")
                    ImportSuppliers(Nothing, "")
            End Select
        Else
            ImportProducts(Nothing, "")
            ImportCustomers(Nothing, "")
            ImportSuppliers(Nothing, "")
        End If
    End Sub
    ''' <summary>
    ''' A blank code imports every product and then applies the PCS default values, while a specific
    ''' code skips that last step. Rows are written to PCS before SMS with the fixed arguments
    ''' shown. Query errors propagate as the ApplicationException from GetArrowTenciaProducts. The
    ''' return value is always empty.
    ''' </summary>
    Public Function ImportProducts(Optional ByVal bgImportData As BackgroundWorker = Nothing, Optional ByVal strProductCode As String = "") As String
        Log.LogInfo("clsSMSArrowTenciaTasks_ImportProducts START")

        Dim dtProducts As DataTable = GetArrowTenciaProducts(strProductCode)
        If (dtProducts.Rows.Count > 0) Then
            clsPCSDBHelpers.InsertProducts_Tencia(m_strConnectionString_PCS, m_strConnectionString_SMS, dtProducts, "SEAFOOD", "SFD", "Seafood", "Bulk Pack", "Wholesale", "N/A")
            clsSMSDBHelpers.InsertProducts_Tencia(m_strConnectionString_SMS, dtProducts, "Wholesale", "BP")

            If (strProductCode.Trim.Length = 0) Then
                clsPCSDBHelpers.SetProductDefaultValues(m_strConnectionString_PCS)
            End If
        Else
            Log.LogInfo("clsSMSArrowTenciaTasks_ImportProducts NO records")
        End If

        Log.LogInfo("clsSMSArrowTenciaTasks_ImportProducts END")

        Return ""
    End Function

    ''' <summary>
    ''' Customers are written to SMS only; a blank code imports all active customers, and an empty
    ''' result only logs.
    ''' </summary>
    Public Function ImportCustomers(Optional ByVal bgImportData As BackgroundWorker = Nothing, Optional ByVal strCustomerCode As String = "") As String
        Log.LogInfo("clsSMSArrowTenciaTasks_ImportCustomers START")

        Dim dtCustomers As DataTable = GetArrowTenciaCustomers(strCustomerCode)
        If (dtCustomers.Rows.Count > 0) Then
            clsSMSDBHelpers.InsertCustomers_Tencia(m_strConnectionString_SMS, dtCustomers, "N/A", "Australia")
        Else
            Log.LogInfo("clsSMSArrowTenciaTasks_ImportCustomers NO records")
        End If

        Log.LogInfo("clsSMSArrowTenciaTasks_ImportCustomers END")

        Return ""
    End Function

    ''' <summary>
    ''' Suppliers are written to PCS only; an empty result only logs and writes nothing.
    ''' </summary>
    Public Function ImportSuppliers(Optional ByVal bgImportData As BackgroundWorker = Nothing, Optional ByVal strSupplierCode As String = "") As String
        Log.LogInfo("clsSMSArrowTenciaTasks_ImportSuppliers START")

        Dim dtSuppliers As DataTable = GetArrowTenciaSuppliers(strSupplierCode)
        If (dtSuppliers.Rows.Count > 0) Then
            clsPCSDBHelpers.InsertSuppliers_Tencia(m_strConnectionString_PCS, dtSuppliers)
        Else
            Log.LogInfo("clsSMSArrowTenciaTasks_ImportSuppliers NO records")
        End If

        Log.LogInfo("clsSMSArrowTenciaTasks_ImportSuppliers END")

        Return ""
    End Function

    Public Function ImportSalesOrders(Optional ByVal bgImportData As BackgroundWorker = Nothing) As String
        '' No code
        Return ""
    End Function

    ''' <summary>
    ''' Never throws. An error before the loop is logged once, and an error for one order is logged
    ''' under its ID before the loop moves on to the next order. An order is marked exported only
    ''' after its CSV has been written, so an order whose export fails stays unmarked.
    ''' </summary>
    Public Function ExportShipments(Optional ByVal bgImportData As BackgroundWorker = Nothing) As String
        Log.LogInfo("clsSMSArrowTenciaTasks_ExportShipments START")

        Try
            Dim lstOrderExported As New List(Of String)
            Using conSMS As New SqlConnection(m_strConnectionString_SMS)
                conSMS.Open()

                ' The folder is checked before any picked data is read; if this throws, the outer
                ' handler logs it and no order is processed.
                clsGeneralMethods.CheckDirectory(m_strExportShipmentFolder, True)

                '' Extract the Picked DO's
                Dim dtPickedData As DataTable = clsSMSOrders.GetPickedDataForArrowTenciaExporting(conSMS)
                If (dtPickedData.Rows.Count > 0) Then

                    ' Yields one row per distinct pair of order ID and manual discount, so an
                    ' order appears once only while all its picked rows share one discount value.
                    Dim dtDistinctOrderIDs As DataTable = dtPickedData.DefaultView.ToTable(True, "OrderID", "OrderManualDiscount")
                    For Each dr As DataRow In dtDistinctOrderIDs.Rows
                        Dim lngOrderID As Long = dr("OrderID")
                        Try
                            ' The filter is built from the numeric ID. CopyToDataTable gives a
                            ' separate table, so later column removals and discount edits leave
                            ' dtPickedData untouched. It never sees zero rows, because the ID came
                            ' from dtPickedData itself.
                            Dim dtProductLines As DataTable = dtPickedData.Select("OrderID=" & lngOrderID).CopyToDataTable
                            ' Appending an empty string turns the cell into text, so a null order
                            ' number gives an empty segment in the file name.
                            Dim strHJOrderNo As String = dtProductLines.Rows(0)("DOC_HEADS_SALES_ORDER_NBR") & ""
                            ' With order ID 1234 and order number SO55, the name becomes
                            ' EXI1234_SO55_ followed by the current time to the second and .csv.
                            Dim strFileName As String = "EXI" & lngOrderID.ToString & "_" & strHJOrderNo & "_" & System.DateTime.Now.ToString("yyyyMMddHHmmss") + ".csv"
                            Dim strCSVFilePath As String = Path.Combine(m_strExportShipmentFolder, strFileName)

                            ' Only the first INVDISC line is changed; orders without one are
                            ' written as picked. The row belongs to dtProductLines, so the edit
                            ' reaches the CSV. It gets quantity -1 and a unit price equal to the
                            ' company discount plus the manual discount, e.g. 12.50 plus 5 gives
                            ' 17.50 and a line worth -17.50.
                            Dim drDiscount As DataRow = dtProductLines.Select("TRANS_LINE_STOCK_CODE='INVDISC'").FirstOrDefault()
                            If (Not drDiscount Is Nothing) Then
                                Dim decHJDiscount As Decimal = clsSMSOrders.CalculateOrderCompanyDiscount(conSMS, lngOrderID, 3, 2, False)
                                Dim decManualDiscount As Decimal = clsGeneralMethods.ParseDecimal(dr("OrderManualDiscount"), -1, 0D)
                                Dim decTotalDiscount As Decimal = decHJDiscount + decManualDiscount
                                drDiscount("TRANS_LINE_ENTERED_QTY") = -1
                                drDiscount("TRANS_LINE_UNIT_PRICE") = decTotalDiscount
                            End If

                            ' These columns are dropped so they do not appear in the file. The
                            ' manual discount was read from dr, not from these rows, so removing
                            ' it here does not change the discount. A missing column throws and
                            ' sends the order to the per-order handler.
                            dtProductLines.Columns.Remove("OrderID")
                            dtProductLines.Columns.Remove("OrderManualDiscount")
                            dtProductLines.Columns.Remove("ItemQuantity")
                            dtProductLines.Columns.Remove("OrderItemNote")
                            clsGeneralMethods.ExportTableToCSV(strCSVFilePath, dtProductLines, False, False)

                            ' If this update fails, the CSV already exists but the order stays
                            ' unmarked and the error is logged under its ID.
                            clsSMSOrders.Update(conSMS, lngOrderID, New SqlParameter() {
                                New SqlParameter("@OrderExported", True),
                                New SqlParameter("@OrderExportedDate", System.DateTime.Now)
                                                })
                        Catch ex As Exception
                            Log.LogError("clsSMSArrowTenciaTasks_ExportShipments (" & lngOrderID & ")", ex)
                        End Try
                    Next
                End If

                conSMS.Close()
            End Using
        Catch ex As Exception
            Log.LogError("clsSMSArrowTenciaTasks_ExportShipments Error", ex)
        End Try

        Log.LogInfo("clsSMSArrowTenciaTasks_ExportShipments END")

        Return ""
    End Function


    Public Function AutoPickFrozenItem(Optional ByVal bgImportData As BackgroundWorker = Nothing) As String
        Log.LogInfo("clsSMSArrowTenciaTasks_AutoPickFrozenProduct START")


        Log.LogInfo("clsSMSArrowTenciaTasks_AutoPickFrozenProduct END")

        Return ""
    End Function
End Class
