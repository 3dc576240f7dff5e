' Imports one purchase order model into PCS inside a single SQL transaction. It can look up an
' existing order by number, inserts an order header when none is found, then adds one detail row
' for each order line whose product code is found. Optional flags decide whether an existing order
' number throws, exits silently or, with the update flag, receives the new lines. Another flag
' decides whether unknown product codes abort the import. Option Compare Text makes the string
' comparisons in this file case-insensitive, including the Select Case on units of measure.
Option Compare Text

Imports System.Data.SqlClient
Imports Valtatia.Plugins.PlantControlSystem.Models

Namespace PlantControlSystem
    ''' <summary>
    ''' This class will import purchase orders to PCS
    ''' </summary>
    Public Class clsPCSPurchaseOrderImporting

        '*************************************************************************************************************
        'Global Variables
        Private m_strConnectionString_PCS As String = ""
        Private m_strConnectionString_SMS As String = ""

        ''' <summary>
        ''' Stores both connection strings; only the PCS one is used by ImportPurchaseOrderEDI.
        ''' </summary>
        Public Sub New(strPCSConnection As String, strSMSConnection As String)
            m_strConnectionString_PCS = strPCSConnection
            m_strConnectionString_SMS = strSMSConnection
        End Sub

        ''' <summary>
        ''' With the check on and the order found, update False either throws or returns, while
        ''' update True keeps the found ID and appends lines to that order. With the check off, a
        ''' new header is inserted even if the number already exists.
        ''' </summary>
        Public Sub ImportPurchaseOrderEDI(objPO As Models.PurchaseOrder, Optional blnCheckOrderNoExisting As Boolean = True, Optional blnThrowOrderExistingMsg As Boolean = True, Optional blnThrowInvalidItemMsg As Boolean = True, Optional blnUpdatePurchaseOrder As Boolean = False)
            Dim objTransaction As SqlTransaction = Nothing
            Dim clsConn As New SqlConnection(m_strConnectionString_PCS)

            Try

                clsConn.Open()
                ' Every lookup and insert below passes this transaction, so none of them is kept
                ' unless the Commit at the end is reached.
                objTransaction = clsConn.BeginTransaction("ImportPOTransaction")

                Dim strProductInvalidMsg As String = ""
                ' The total, notes and company ID stay at zero and empty; they go to the header
                ' insert unchanged.
                Dim decOrderExGSTTotal As Decimal = 0
                Dim strOrderNotes As String = ""
                Dim strCompanyID As String = ""

                'Check is this Purchase Order Number exists in the system
                Dim guidPurchaseOrderID As System.Guid = Guid.Empty
                If (blnCheckOrderNoExisting = True) Then
                    guidPurchaseOrderID = clsPCSOrder.GetID(clsConn, objPO.OrderNumber, objTransaction)
                    If (guidPurchaseOrderID <> Guid.Empty AndAlso blnUpdatePurchaseOrder = False) Then
                        'throw error - Purchase Order already exists
                        If (blnThrowOrderExistingMsg = True) Then
                            Throw New Exception("Purchase Order Number '" & objPO.OrderNumber & "' already exists in the system.")
                        Else
                            ' Only the lookup has run at this point, so nothing has been written;
                            ' the Finally still disposes the transaction and closes the
                            ' connection.
                            Exit Sub
                        End If
                    End If
                End If

                'insert the new purchase order
                If (guidPurchaseOrderID = Guid.Empty) Then
                    'insert the new purchase order
                    guidPurchaseOrderID = clsPCSOrder.InsertOrderEDI(clsConn, objTransaction, objPO.OrderDate, objPO.OrderRequiredDate, objPO.OrderReceivedDate, decOrderExGSTTotal, False, strOrderNotes, False, False, Nothing, False, objPO.SupplierCode, objPO.OrderNumber, objPO.OrderInvoiceNumber, objPO.OrderBillTo, objPO.OrderShipTo, 0D, 0D, strCompanyID, "", "", "", False, Nothing, False, Guid.Empty, False, "", "")
                End If

                'add new purchase order
                For Each detail In objPO.OrderLines
                    '****************************************************************************************************************
                    'add new purchase order details
                    Dim product_plu As String = detail.ProductCode
                    Dim priceExGst As Decimal = detail.PriceExGST
                    Dim unitMeasure As String = detail.UOM
                    Dim product_weight_base As Boolean = False
                    Dim product_tax As Boolean = False

                    ' Maps EDI unit codes onto PCS names. For example "kgm" becomes "KILO" and
                    ' "ea" becomes "EACH". An unlisted code such as "Box" passes through in its
                    ' original case.
                    Select Case detail.UOM.ToUpper()
                        'PCS And EDI Different Code
                        Case "KG"
                            unitMeasure = "KILO"
                        Case "KGM"
                            unitMeasure = "KILO"
                        Case "KILOGRAM"
                            unitMeasure = "KILO"
                        Case "KILOGRAMS"
                            unitMeasure = "KILO"
                        Case "EA"
                            unitMeasure = "EACH"
                        Case "CTN"
                            unitMeasure = "CARTON"
                        Case Else
                            unitMeasure = detail.UOM
                    End Select

                    ' The product is looked up by PLU inside the same transaction. Only the first
                    ' row is read, and it supplies the weight-base and tax flags for the detail
                    ' row.
                    Dim dtProduct As DataTable = clsPCSProduct.GetDataTableByPLUCode(clsConn, product_plu, objTransaction)
                    If (dtProduct.Rows.Count > 0) Then

                        Dim dr As DataRow = dtProduct.Rows(0) 'this will always have one record

                        product_weight_base = clsGeneralMethods.ParseBoolean(dr("fldProductWeightBase"), False)
                        product_tax = clsGeneralMethods.ParseBoolean(dr("fldProductTax"), False)

                        ' Each detail carries the mapped unit, the order date and the line number
                        ' as text; the other literal arguments are the same for every EDI line.
                        clsPCSOrderDetail.InsertOrderDetailEDI(clsConn, objTransaction, guidPurchaseOrderID, product_plu, priceExGst, 0, detail.Notes, 0, detail.Quantity, unitMeasure, product_weight_base, False, product_tax, objPO.OrderDate, False, False, False, 1D, False, CStr(detail.LineNo))
                    Else
                        ' Unknown PLUs are collected instead of thrown at once, so every bad code
                        ' appears in one message, one per line.
                        strProductInvalidMsg = strProductInvalidMsg & "Product - PLU '" & product_plu & "' does not exist in the system." & vbNewLine
                    End If

                Next

                'throw exception if there are products that don't exist in the system
                If (strProductInvalidMsg.Trim.Length > 0 And blnThrowInvalidItemMsg = True) Then
                    Throw New Exception(strProductInvalidMsg)
                End If

                ' If Commit fails, a Rollback is attempted and any rollback error is ignored, so
                ' the commit error is the one rethrown.
                Try
                    objTransaction.Commit()
                Catch objError As Exception
                    Try
                        objTransaction.Rollback()
                    Catch objError2 As Exception
                    End Try
                    Throw
                End Try

            Catch ex As Exception
                ' Throw ex rethrows the same exception object, with its stack trace starting from
                ' this line.
                Throw ex
            Finally

                ' This block runs on success, silent exit and error alike. Disposing a transaction
                ' that was never committed discards its work before the connection is closed.
                If (objTransaction IsNot Nothing) Then
                    objTransaction.Dispose()
                End If

                If (Not IsNothing(clsConn) AndAlso clsConn.State = ConnectionState.Open) Then
                    clsConn.Close()
                End If

            End Try

        End Sub

    End Class
End Namespace
