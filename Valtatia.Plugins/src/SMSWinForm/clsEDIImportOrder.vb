Imports System.Xml
Namespace SMSWinForm
''' <summary>
''' Holds one EDI order: interchange references, sender and receiver addresses, header values and
''' its detail lines. String fields start empty, and OrderDetails starts as an empty list so lines
''' can be added without creating it first.
''' </summary>
Public Class EDIB2BOrder
    Public InterchangeControlRefFrom As String = ""
    Public InterchangeControlRefTo As String = ""
    Public EDIAddressSender As String = ""
    Public EDIAddressReceiver As String = ""
    Public EDIMessageNo As String = ""
    Public EDIMessageType As EDIB2BMessageType
    Public ShipToDCNumber As String = ""
    Public VendorNo As String = ""
    Public OrderNumber As String = ""
    Public OrderDate As Date
    Public DeliveryDate As Date
    Public OrderDetails As New List(Of EDIB2BOrderDetail)
    Public TotalValue As Decimal = 0
End Class

Public Class clsEDINAV
    Public Shared Function ParseEDINAVCSV(strFilePath As String) As EDIFileImportingOrder
        Dim objEDIFileImportingOrder As EDIFileImportingOrder
        Dim objDataTable As DataTable
        Dim objDataRow As DataRow
        Dim intRowNo As Integer
        Dim strTest As String
        Dim objListOfItemCodes As New List(Of String)
        Try
            objDataTable = clsGeneralMethods.ReadTextFileToDataTable(strFilePath, "NAVOrders", False)
            If objDataTable.Rows.Count > 0 Then
                For intRowNo = 0 To objDataTable.Rows.Count - 1
                    objDataRow = objDataTable.Rows(intRowNo)
                    strTest = CStr(objDataRow(0) & "")
                    If intRowNo = 0 Then
                        objEDIFileImportingOrder = New EDIFileImportingOrder()
                        objEDIFileImportingOrder.CompanyCode = CStr(objDataRow(0))
                        objEDIFileImportingOrder.OrderNumber = CStr(objDataRow(1))
                        objEDIFileImportingOrder.OrderDate = clsGeneralMethods.ParseDateTime(objDataRow(2))
                        ' Unlike the order date, the delivery date is converted with CDate, which
                        ' follows the current culture's date format and throws on text that is not
                        ' a date.
                        objEDIFileImportingOrder.DeliveryDate = CDate(objDataRow(3))
                        objEDIFileImportingOrder.DeliveryInstructions = ""
                        objEDIFileImportingOrder.OrderDetails = New List(Of EDIFileImportingOrderDetail)
                    End If

                    Dim objOrderDetail As New EDIFileImportingOrderDetail
                    objOrderDetail.LineNo = intRowNo + 1
                    objOrderDetail.ItemCode = CStr(objDataRow(5))
                    objOrderDetail.ItemDescription = CStr(objDataRow(8))
                    objOrderDetail.Quantity = clsGeneralMethods.ParseDecimal(objDataRow(9), -1)
                    objOrderDetail.UOM = ""

                    ' The duplicate test is an exact, case-sensitive string match, so "a1" and
                    ' "A1" are both kept.
                    If Not (objListOfItemCodes.Contains(objOrderDetail.ItemCode)) Then
                        objEDIFileImportingOrder.OrderDetails.Add(objOrderDetail)
                        objListOfItemCodes.Add(objOrderDetail.ItemCode)
                    End If
                Next
            Else
                Throw New Exception("Unable to extract data. There is no record or invalid data!")
            End If
        Catch ex As Exception
            Throw ex
        End Try
        Return objEDIFileImportingOrder
    End Function
End Class

Public Class clsEDIObnoLio
    ''' <summary>
    ''' Reads a file whose first column tags each row. The H row must come before any I, D or T row,
    ''' because until then the order object is Nothing. A second H row starts a new order and
    ''' discards the lines gathered so far. Rows with any other tag are ignored.
    ''' </summary>
    Public Shared Function ParseEDIObnoLioCSV(strFilePath As String) As EDIFileImportingOrder
        Dim objEDIFileImportingOrder As EDIFileImportingOrder
        Dim objDataTable As DataTable
        Dim objDataRow As DataRow
        Dim intRowNo As Integer
        Dim strTest As String
        Try
            objDataTable = clsGeneralMethods.ReadTextFileToDataTable(strFilePath, "FGOrders", False)
            If objDataTable.Rows.Count > 0 Then
                For intRowNo = 0 To objDataTable.Rows.Count - 1
                    objDataRow = objDataTable.Rows(intRowNo)
                    strTest = CStr(objDataRow(0) & "")
                    ' The tag is trimmed and upper-cased, so " h" counts as H.
                    Select Case strTest.Trim.ToUpper
                        Case "H"
                            objEDIFileImportingOrder = New EDIFileImportingOrder()
                            objEDIFileImportingOrder.CompanyCode = CStr(objDataRow(1))
                            objEDIFileImportingOrder.OrderDate = clsGeneralMethods.ParseDateTime(objDataRow(6))
                            objEDIFileImportingOrder.OrderNumber = CStr(objDataRow(7))

                            objEDIFileImportingOrder.OrderDetails = New List(Of EDIFileImportingOrderDetail)
                        Case "I"
                            Dim objOrderDetail As New EDIFileImportingOrderDetail
                            objOrderDetail.LineNo = intRowNo
                            objOrderDetail.ItemCode = CStr(objDataRow(1))
                            objOrderDetail.ItemDescription = CStr(objDataRow(2))
                            objOrderDetail.Price = clsGeneralMethods.ParseDecimal(objDataRow(3), -1)
                            objOrderDetail.Quantity = clsGeneralMethods.ParseDecimal(objDataRow(6), -1)
                            objOrderDetail.CustomerCodeCode = CStr(objDataRow(11))
                            objOrderDetail.UOM = ""
                            objEDIFileImportingOrder.OrderDetails.Add(objOrderDetail)
                        Case "D"
                            objEDIFileImportingOrder.DeliveryInstructions = CStr(objDataRow(1))
                            ' Delivery values are set only by a D row. Without one, DeliveryDate
                            ' keeps Date's default of 1 January 0001 and DeliveryInstructions
                            ' stays empty; likewise TotalValue stays 0 without a T row.
                            objEDIFileImportingOrder.DeliveryDate = CDate(objDataRow(2))
                        Case "T"
                            objEDIFileImportingOrder.TotalValue = clsGeneralMethods.ParseDecimal(objDataRow(2), -1)
                    End Select
                Next
            Else
                Throw New Exception("Unable to extract data. There is no record or invalid data!")
            End If
        Catch ex As Exception
            Throw ex
        End Try
        Return objEDIFileImportingOrder
    End Function

    ''' <summary>
    ''' Loads an XML purchase order. Header values come from the TempPurchaseOrder child of the root
    ''' element, and each TempPurchaseItems child becomes one detail line, numbered from 1 in
    ''' document order. A file with no item elements throws, even when the header is present.
    ''' </summary>
    Public Shared Function ParseEDIObnoLioXMl(strFilePath As String) As EDIFileImportingOrder
        Dim objEDIFileImportingOrder As EDIFileImportingOrder
        Dim objXmlDocument As XmlDocument
        Dim objXMLSingleNode As XmlNode
        Dim objXMLNodeList As XmlNodeList
        Dim intRecordNo As Integer

        Try
            objXmlDocument = New XmlDocument()
            ' With no resolver, DTDs and other external resources referenced by the file are not
            ' fetched while the file loads.
            objXmlDocument.XmlResolver = Nothing
            objXmlDocument.Load(strFilePath)
            ' The document is reloaded from the text returned by clsXML.RemoveAllNameSpaces. The
            ' plain element names in the XPath queries below are matched against this reloaded
            ' document.
            objXmlDocument.LoadXml(clsXML.RemoveAllNameSpaces(objXmlDocument.OuterXml))

            objXMLSingleNode = objXmlDocument.DocumentElement.SelectSingleNode("TempPurchaseOrder")
            objEDIFileImportingOrder = New EDIFileImportingOrder()
            objEDIFileImportingOrder.CompanyCode = clsXML.GetSingleNodeInnerText(objXMLSingleNode, "AccountID")
            objEDIFileImportingOrder.OrderDate = clsGeneralMethods.ParseDateTime(clsXML.GetSingleNodeInnerText(objXMLSingleNode, "Posting_Date"))
            objEDIFileImportingOrder.OrderNumber = clsXML.GetSingleNodeInnerText(objXMLSingleNode, "PurchaseOrder")
            objEDIFileImportingOrder.DeliveryDate = clsGeneralMethods.ParseDateTime(clsXML.GetSingleNodeInnerText(objXMLSingleNode, "RequiredDeliveryDate"))
            ' Location name and instructions are joined with one space, and the same text is
            ' copied into OrderNotes. Location "Dock 3" with instructions "Rear door" gives "Dock
            ' 3 Rear door" in both fields.
            objEDIFileImportingOrder.DeliveryInstructions = clsXML.GetSingleNodeInnerText(objXMLSingleNode, "LocationName") & " " & clsXML.GetSingleNodeInnerText(objXMLSingleNode, "DeliveryInstructions")
            objEDIFileImportingOrder.OrderNotes = objEDIFileImportingOrder.DeliveryInstructions
            objEDIFileImportingOrder.TotalValue = clsGeneralMethods.ParseDecimal(clsXML.GetSingleNodeInnerText(objXMLSingleNode, "Transaction_Total"), -1)

            objXMLNodeList = objXmlDocument.DocumentElement.SelectNodes("TempPurchaseItems")
            If objXMLNodeList IsNot Nothing AndAlso objXMLNodeList.Count > 0 Then
                objEDIFileImportingOrder.OrderDetails = New List(Of EDIFileImportingOrderDetail)
                intRecordNo = 0
                ' The loop reuses objXMLSingleNode, so every header field must be read before this
                ' point; afterwards the variable refers to the last item node.
                For Each objXMLSingleNode In objXMLNodeList
                    intRecordNo += 1
                    Dim objOrderDetail As New EDIFileImportingOrderDetail
                    objOrderDetail.LineNo = intRecordNo
                    objOrderDetail.ItemCode = clsXML.GetSingleNodeInnerText(objXMLSingleNode, "Supplier_Code")
                    objOrderDetail.ItemDescription = clsXML.GetSingleNodeInnerText(objXMLSingleNode, "Description")
                    objOrderDetail.Price = clsGeneralMethods.ParseDecimal(clsXML.GetSingleNodeInnerText(objXMLSingleNode, "Item_Cost"), -1)
                    objOrderDetail.Quantity = clsGeneralMethods.ParseDecimal(clsXML.GetSingleNodeInnerText(objXMLSingleNode, "Posting_Qty"), -1)
                    objOrderDetail.CustomerCodeCode = clsXML.GetSingleNodeInnerText(objXMLSingleNode, "Inventory_Code")
                    objOrderDetail.UOM = clsXML.GetSingleNodeInnerText(objXMLSingleNode, "Size")
                    objOrderDetail.Notes = clsXML.GetSingleNodeInnerText(objXMLSingleNode, "ItemOrderNotes")
                    objEDIFileImportingOrder.OrderDetails.Add(objOrderDetail)
                Next
            Else
                Throw New Exception("Unable to extract data. There is no record or invalid data!")
            End If
        Catch ex As Exception
            Throw ex
        End Try
        Return objEDIFileImportingOrder
    End Function
End Class

''' <summary>
''' The order object that every parser returns. OrderDetails starts as an empty list, but each
''' parser replaces it with a list of its own.
''' </summary>
Public Class EDIFileImportingOrder
    Public OrderNumber As String = ""
    Public OrderDate As Date
    Public OrderNotes As String = ""
    Public CompanyCode As String = ""
    Public DeliveryDate As Date
    Public DeliveryInstructions As String = ""
    Public OrderDetails As New List(Of EDIFileImportingOrderDetail)
    Public TotalValue As Decimal = 0
End Class

''' <summary>
''' One order line. Price stays 0 from the NAV parser, which never sets it, and Notes is filled only
''' by the XML parser.
''' </summary>
Public Class EDIFileImportingOrderDetail
    Public LineNo As Integer = 0
    Public ItemCode As String = ""
    Public ItemDescription As String = ""
    Public CustomerCodeCode As String = ""
    Public Price As Decimal = 0
    Public Quantity As Decimal = 0
    Public UOM As String = ""
    Public Notes As String = ""
End Class
End Namespace
