' Takes a dated snapshot of every pallet whose fldPalletState is not 1. It copies each pallet's
' Pallet row into PalletStock and its PalletDetails rows into PalletStockDetails, stamping each
' with the date of the trigger timestamp. RunTaskAsync runs the two copies one after the other on
' the calling thread, each over its own connection, and then returns a task that has already
' completed. Both copies follow the same pattern: they load the target table through a data
' adapter, add new rows copied from the source column by column, and send them back in a single
' Update.
Imports PlantControlSystem.Service.DataContracts
Imports Valtatia.Logging

<ScheduledTask2Attribute("Copy Pallet Stock Data")> _
Public Class CopyPalletStockData
    Implements IScheduledTask2

    Public Function RunTaskAsync(ByVal dTriggerTimestamp As Date, ByVal dicParameters As Dictionary(Of String, String), ByVal pspServiceProvider As IPluginServiceProvider) As Task Implements IScheduledTask2.RunTaskAsync
        Dim psServices = New PluginServices(pspServiceProvider)

        Log.LogDebug("Using date/time: " + dTriggerTimestamp.ToString("yyyy/MM/dd HH:mm:ss"))

        CopyPalletStockDataOnDate(psServices, dTriggerTimestamp)
        CopyPalletDetailsStockData(psServices, dTriggerTimestamp)

        Return Task.CompletedTask
    End Function

    Private Sub CopyPalletStockDataOnDate(ByVal psServices As PluginServices, ByVal dtDate As Date)
        Using sqlConn = New SqlClient.SqlConnection(psServices.DatabaseService.PcsConnectionString)
            sqlConn.Open()

            ' These are the source rows; the details copy uses the same state filter, so both
            ' snapshots cover the same pallets.
            Using dtPallet = Database.ExecuteDataTable(sqlConn, "SELECT * FROM Pallet WHERE fldPalletState <> 1")
                Using sdaPalletsSelect = New SqlClient.SqlDataAdapter("SELECT * FROM PalletStock", sqlConn)
                    Using cmdInsert = New SqlClient.SqlCommandBuilder(sdaPalletsSelect)

                        ' Builds the INSERT from the PalletStock schema; the builder then supplies
                        ' it to the adapter when Update runs.
                        cmdInsert.GetInsertCommand()

                        Using dtPalletStcok = New DataTable()
                            'fill the data table we want to insert to the db
                            sdaPalletsSelect.Fill(dtPalletStcok)

                            'Load data into a Datrow not yet in the set
                            For Each drPalletRow As DataRow In dtPallet.Rows
                                Dim dr As DataRow = dtPalletStcok.NewRow()

                                ' Every target column except fldPalletStockDateTime is copied by
                                ' name from the source row, so each such column must also exist in
                                ' Pallet or the lookup throws.
                                For Each dc As DataColumn In dtPalletStcok.Columns
                                    'date dtPalletStockDateTime 
                                    If dc.ColumnName = "fldPalletStockDateTime" Then
                                        ' Only the date part is kept, so a trigger at 14:30 stores
                                        ' midnight of that day.
                                        dr.Item(dc) = dtDate.Date
                                    Else
                                        dr.Item(dc) = drPalletRow(dc.ColumnName)
                                    End If
                                Next

                                'Add the row to the dataset
                                dtPalletStcok.Rows.Add(dr)
                            Next

                            'once all rows are added to the table, then execute a batch update
                            sdaPalletsSelect.Update(dtPalletStcok)
                        End Using
                    End Using
                End Using
            End Using

            sqlConn.Close()
        End Using
    End Sub

    Private Sub CopyPalletDetailsStockData(ByVal psServices As PluginServices, ByVal dtDate As Date)
        Using sqlConn = New SqlClient.SqlConnection(psServices.DatabaseService.PcsConnectionString)
            sqlConn.Open()

            ' Only the detail columns are selected, so the copy by name below matches
            ' PalletStockDetails columns against PalletDetails columns.
            Using dtPallet = Database.ExecuteDataTable(sqlConn, "SELECT pd.* FROM Pallet p INNER JOIN PalletDetails pd ON p.fldPalletID = pd.fldPalletID WHERE p.fldPalletState <> 1")
                Using sdaPalletsSelect = New SqlClient.SqlDataAdapter("SELECT * FROM PalletStockDetails", sqlConn)
                    Using cmdInsert = New SqlClient.SqlCommandBuilder(sdaPalletsSelect)

                        cmdInsert.GetInsertCommand()

                        Using dtPalletStcok = New DataTable()
                            'fill the data table we want to insert to the db
                            sdaPalletsSelect.Fill(dtPalletStcok)

                            'Load data into a Datrow not yet in the set
                            For Each drPalletRow As DataRow In dtPallet.Rows
                                Dim dr As DataRow = dtPalletStcok.NewRow()

                                For Each dc As DataColumn In dtPalletStcok.Columns
                                    'date dtPalletStockDateTime 
                                    If dc.ColumnName = "fldPalletStockDateTime" Then
                                        ' Any fldPalletStockDateTime column gets the same date as
                                        ' the header rows written by CopyPalletStockDataOnDate
                                        ' from the same trigger timestamp.
                                        dr.Item(dc) = dtDate.Date
                                    Else
                                        dr.Item(dc) = drPalletRow(dc.ColumnName)
                                    End If
                                Next

                                'Add the row to the dataset
                                dtPalletStcok.Rows.Add(dr)
                            Next

                            'once all rows are added to the table, then execute a batch update
                            sdaPalletsSelect.Update(dtPalletStcok)
                        End Using
                    End Using
                End Using
            End Using

            sqlConn.Close()
        End Using
    End Sub
End Class
