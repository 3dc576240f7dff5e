' Exports unexported sales to a timestamped CSV file in the configured folder and flags each
' exported sale in the database. RunTaskAsync builds the file path and opens one connection, which
' ProcessTask and SaleData share. LoadUnexported first reads every sale product line into memory
' and closes its reader. Only afterwards does ProcessTask write the rows and issue the per-sale
' UPDATE commands on that same connection.
Imports System.Data.SqlClient
Imports PlantControlSystem.Service.DataContracts

<ScheduledTask2Attribute("ExportSalesNexus")>
<ScheduledTask2Param("Task Parameters", "ExportPath", GetType(String), True, "The folder that the Nexus CSV export file is written to.")>
<ScheduledTask2Param("Task Parameters", "DebitorCode", GetType(String), True, "The debitor code written at the start of every exported line.")>
Public Class ExportSalesNexus
    Implements PlantControlSystem.Service.DataContracts.IScheduledTask2

    Public Function RunTaskAsync(dTriggerTimestamp As DateTime, dicParameters As Dictionary(Of String, String), pspServiceProvider As IPluginServiceProvider) As Task Implements IScheduledTask2.RunTaskAsync
        Dim psPluginServices As New PluginServices(pspServiceProvider)

        ' The backslash escapes the underscore in the format, so the name reads
        ' Nexus_Export_yyyyMMdd_HHmmss.csv in local time.
        Dim strFile As String = System.IO.Path.Combine(dicParameters("ExportPath"), "Nexus_Export_" & Date.Now.ToString("yyyyMMdd\_HHmmss") & ".csv")

        Using scpcsConnection As New SqlConnection(psPluginServices.DatabaseService.PcsConnectionString)
            scpcsConnection.Open()


            ProcessTask(scpcsConnection, strFile, dicParameters("DebitorCode"))

            scpcsConnection.Close()
        End Using

        ' All the work above runs synchronously, so the task is already complete when it is
        ' returned.
        Return Task.CompletedTask
    End Function

    Private Sub ProcessTask(scPcsConnection As SqlConnection, strFile As String, strDebitorCode As String)
        Dim lstSales As List(Of SaleData) = SaleData.LoadUnexported(scPcsConnection)

        Using csvFile As New Csv(strFile)
            ' This loop depends on LoadUnexported ordering rows by sale ID, which keeps the
            ' product rows of one sale adjacent. For sale IDs 5, 5, 7, the sales are marked at i =
            ' 1 and at i = 2.
            For i As Integer = 0 To lstSales.Count - 1
                Dim s As SaleData = lstSales(i)


                csvFile.AppendRow(strDebitorCode, s.SaleDate.ToString("dd/MM/yy", Globalization.CultureInfo.InvariantCulture), s.SaleID.ToString, 1, "1", s.ProductCode, s.Quantity, s.PricePerUnitInc)
                ' The row is written before the sale is marked, so a failure before this call
                ' leaves the sale unexported for the next run. A sale with several products is
                ' marked once, after its last product row.
                If i = lstSales.Count - 1 OrElse lstSales(i + 1).SaleID <> s.SaleID Then
                    s.MarkExported(scPcsConnection)
                End If
            Next
        End Using

    End Sub

    Private Class SaleData
        Public ReadOnly Property SaleID As Int64
        Public ReadOnly Property SaleDate As Date
        Public ReadOnly Property Quantity As Decimal
        Public ReadOnly Property ProductCode As String
        Public ReadOnly Property PricePerUnitInc As Decimal

        ''' <summary>
        ''' Only LoadUnexported creates instances, one per joined sale product row. For a
        ''' weight-based product, Quantity is the quantity times the weight, so 2 items of weight
        ''' 1.5 give 3. Otherwise it is the plain quantity.
        ''' </summary>
        Private Sub New(drReader As SqlDataReader)
            _SaleID = drReader.Item("fldSaleID")
            _SaleDate = drReader.Item("fldSaleDateTime")
            If drReader.Item("fldSaleProductWeightBased") Then
                _Quantity = drReader.Item("fldSaleProductQuantity") * drReader.Item("fldSaleProductWeight")
            Else
                _Quantity = drReader.Item("fldSaleProductQuantity")
            End If
            _ProductCode = drReader.Item("ProductPLU")
            _PricePerUnitInc = drReader.Item("fldSaleProductPricePerUnit")
        End Sub

        ''' <summary>
        ''' Sets the flag that removes every product row of this sale from later LoadUnexported
        ''' results.
        ''' </summary>
        Public Sub MarkExported(scPcsConnection As SqlConnection)
            Dim strSQL As String = "UPDATE [Sales] SET [fldSaleExported] = 1 WHERE [fldSaleID] = @SaleID"
            Using scmCommand As New SqlCommand(strSQL, scPcsConnection)
                scmCommand.Parameters.Add("@SaleID", SqlDbType.BigInt).Value = SaleID
                scmCommand.ExecuteNonQuery()
            End Using
        End Sub

        Public Shared Function LoadUnexported(scPcsConnection As SqlConnection) As List(Of SaleData)
            Dim lstReturn As New List(Of SaleData)

            ' The inner join leaves out sales that have no product rows, so such sales are never
            ' exported or marked. A NULL flag counts as unexported, the same as 0.
            Dim strSQL As String = "SELECT s.[fldSaleID], s.[fldSaleDateTime], s.[fldSaleGrandTotalEx], s.[fldSaleTaxTotal],
sp.[ProductPLU], sp.[fldSaleProductWeight], sp.[fldSaleProductQuantity], sp.[fldSaleProductWeightBased], sp.[Taxable],  sp.[fldSaleProductPricePerUnit]
FROM [Sales] s
INNER JOIN [SalesProducts] sp ON sp.[fldSaleID] = s.[fldSaleID]
WHERE s.[fldSaleExported] IS NULL OR s.[fldSaleExported] = 0
ORDER BY s.[fldSaleID] ASC"

            Using scmCommand As New SqlCommand(strSQL, scPcsConnection)
                Using drReader As SqlDataReader = scmCommand.ExecuteReader
                    Try
                        ' Every row is materialised before the reader closes, so no reader is
                        ' still open when ProcessTask later runs UPDATE commands on this
                        ' connection.
                        While drReader.Read
                            lstReturn.Add(New SaleData(drReader))
                        End While
                    Finally
                        drReader.Close()
                    End Try
                End Using
            End Using

            Return lstReturn
        End Function

    End Class
End Class
