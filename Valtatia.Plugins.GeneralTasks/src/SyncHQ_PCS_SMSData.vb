' Two scheduled tasks copy reference tables from a headquarters web service into local databases,
' one task into the PCS database and one into the SMS database. Each task syncs a fixed list of
' tables one after another, and any exception ends the run for the remaining tables. For each
' table, the per-table method skips names found in an exclusion setting, downloads every row and
' passes the result to RecordExistUpdateTable. That function loads the local table, matches rows
' on column 0, adds or overwrites rows while skipping excluded columns, and writes everything back
' with one adapter Update. For tables flagged as identity tables, IDENTITY_INSERT is switched on
' around that Update, and InsertWithKey makes the insert carry the headquarters key.
Imports System.Threading.Tasks
Imports PlantControlSystem
Imports PlantControlSystem.Service.DataContracts
Imports PlantControlSystem.GlobalCode
Imports Valtatia.Plugins.GeneralTasks.PCSWS
Imports Valtatia.Logging
Imports System.Data.SqlClient

<ScheduledTask2Attribute("SyncHQPCSData")>
Public Class SyncHQPCSData
    Implements IScheduledTask2

    ''' <summary>
    ''' All work runs synchronously before a completed task is returned, and the trigger timestamp
    ''' and parameter dictionary are not read.
    ''' </summary>
    Public Function RunTaskAsync(dTriggerTimestamp As Date, dicParameters As System.Collections.Generic.Dictionary(Of String, String), pspServiceProvider As Service.DataContracts.IPluginServiceProvider) As Threading.Tasks.Task Implements Service.DataContracts.IScheduledTask2.RunTaskAsync


        Dim psServices As New PluginServices(pspServiceProvider)

        ' The third argument selects the identity path in RecordExistUpdateTable, so True belongs
        ' only to tables whose key column must be inserted explicitly.
        SyncHQPCSDataTable(psServices, "SEX", False)
        SyncHQPCSDataTable(psServices, "AGENT", False)
        SyncHQPCSDataTable(psServices, "PROCESSOR", False)
        SyncHQPCSDataTable(psServices, "PRODUCER", False)

        SyncHQPCSDataTable(psServices, "GRADE", False)
        SyncHQPCSDataTable(psServices, "GRADEFED", False)
        SyncHQPCSDataTable(psServices, "HIDECOMPANY", False)

        SyncHQPCSDataTable(psServices, "MSAGRADE", True)
        SyncHQPCSDataTable(psServices, "MSAADJDAYS", True)
        SyncHQPCSDataTable(psServices, "MSABoningData", True)
        SyncHQPCSDataTable(psServices, "MSABONING", True)
        SyncHQPCSDataTable(psServices, "MSAMUSCLE", True)
        SyncHQPCSDataTable(psServices, "MSAUOSS", True)

        SyncHQPCSDataTable(psServices, "COOKTYPE", True)
        SyncHQPCSDataTable(psServices, "PRICING", True)
        SyncHQPCSDataTable(psServices, "PRICINGOTHER", True)
        SyncHQPCSDataTable(psServices, "PRICINGOTHERDATA", True)
        SyncHQPCSDataTable(psServices, "SPECIE", True)
        SyncHQPCSDataTable(psServices, "SPECIEFASTGRADE", False)
        SyncHQPCSDataTable(psServices, "PRODUCTTYPE", True)

        SyncHQPCSDataTable(psServices, "ProductLocation", True)

        SyncHQPCSDataTable(psServices, "PACKAGE", True)
        SyncHQPCSDataTable(psServices, "PRODUCT", False)
        SyncHQPCSDataTable(psServices, "PRODUCTEXPIRY", False)

        SyncHQPCSDataTable(psServices, "DISCOUNTTYPE", False)
        SyncHQPCSDataTable(psServices, "DISCOUNTREASON", False)
        SyncHQPCSDataTable(psServices, "PAYMENTS", False)
        SyncHQPCSDataTable(psServices, "CUSTOMER", False)

        SyncHQPCSDataTable(psServices, "OPERATOR", False)
        SyncHQPCSDataTable(psServices, "OPERATORACCESS", False)

        Return Task.CompletedTask
    End Function

    Private Sub SyncHQPCSDataTable(psServices As PluginServices, strTableName As String, blnIdentity As Boolean)
        ' This is a substring test on the whole setting, so a name is skipped if it appears
        ' anywhere inside it: a setting of "PRODUCTEXPIRY" also skips "PRODUCT".
        If InStr(psServices.Config.AppAutoUpdateURLPCSExcludeTable, strTableName) > 0 Then Exit Sub

        Log.LogInfo("Started Download of SyncHQPCSDataTable: " & strTableName)
        Using psPCSWS As New Valtatia.Plugins.GeneralTasks.PCSWS.PCSWebServices
            ' The service URL must be set before the call below, because the proxy otherwise
            ' targets whatever address it was built with.
            psPCSWS.Url = psServices.Config.DefaultHQWebService

            ' RecordExistUpdateTable builds its local SELECT and IDENTITY_INSERT statements from
            ' TableName, so the downloaded table is renamed to the local table name first.
            Using dsResult As DataSet = psPCSWS.GetDataSet2("SELECT * FROM [" + strTableName + "]")
                dsResult.Tables(0).TableName = strTableName
                Log.LogInfo("Finished Download of SyncHQPCSDataTable: " & strTableName & "   Records: " & dsResult.Tables(0).Rows.Count & vbNewLine & "Staring sync Data ... ")

                ' Passing the PCS connection string both targets the PCS database and makes
                ' RecordExistUpdateTable use the PCS list of excluded fields.
                RecordExistUpdateTable(psServices, dsResult.Tables(0), blnIdentity, psServices.DatabaseService.PcsConnectionString)
                Log.LogInfo("Finished Syncing SyncHQPCSDataTable: " & strTableName)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Returns the count of rows written by Update. The connection string chooses the exclusion
    ''' list: if it equals the PCS string, the PCS field list is used, and any other string gets the
    ''' SMS list.
    ''' </summary>
    Public Shared Function RecordExistUpdateTable(ByVal psServices As PluginServices, ByVal table As DataTable, ByVal blnIdentity As Boolean, ByVal strCNString As String) As Integer
        Dim strSQL As String
        Dim arrCols As New List(Of String)
        If strCNString = psServices.DatabaseService.PcsConnectionString Then
            ' The list is lowercased and split on semicolons, pipes or commas with empties
            ' dropped, so "ModifiedBy;Stamp||Notes" gives modifiedby, stamp and notes, which are
            ' matched against lowercased column names below.
            arrCols.AddRange(psServices.Config.AppAutoUpdateURLPCSExcludeFields.ToLower.Split(New Char() {";"c, "|"c, ","c}, StringSplitOptions.RemoveEmptyEntries))
        Else
            arrCols.AddRange(psServices.Config.AppAutoUpdateURLSMSExcludeFields.ToLower.Split(New Char() {";"c, "|"c, ","c}, StringSplitOptions.RemoveEmptyEntries))
        End If

        Using cnGeneral As New SqlClient.SqlConnection(strCNString)
            cnGeneral.Open()
            strSQL = "SELECT * FROM [" & table.TableName & "]"
            Using cmUpdate As New SqlClient.SqlCommand(strSQL, cnGeneral)
                Using daGeneral As New SqlClient.SqlDataAdapter(cmUpdate)
                    Using cbGeneral As New SqlClient.SqlCommandBuilder(daGeneral)
                        ' Asking for the commands here makes the builder generate them from the
                        ' SELECT's schema now, and the update command can only be built if the
                        ' table returns key column information. InsertWithKey later clones the
                        ' generated insert.
                        cbGeneral.GetInsertCommand()
                        cbGeneral.GetUpdateCommand()

                        Using dtGeneral As New DataTable
                            ' The whole local table is loaded, so its rows start out Unchanged and
                            ' only rows touched below are written back.
                            daGeneral.Fill(dtGeneral)

                            ' Rows are matched by position 0 in both tables, so the key must be
                            ' the first column locally and in the downloaded data. The linear scan
                            ' costs incoming rows times local rows.
                            For Each drMSA As DataRow In table.Rows
                                Dim drGeneral As DataRow = Nothing
                                For Each drGen As DataRow In dtGeneral.Rows
                                    If drGen(0) = drMSA(0) Then
                                        drGeneral = drGen
                                        Exit For
                                    End If
                                Next
                                ' An unmatched incoming row becomes a new local row in Added
                                ' state, which Update later sends through the insert command.
                                If drGeneral Is Nothing Then
                                    drGeneral = dtGeneral.NewRow
                                    dtGeneral.Rows.Add(drGeneral)
                                End If

                                ' Columns are taken from the local table and looked up by name in
                                ' the incoming row. Incoming columns with no local counterpart are
                                ' ignored, and local rows absent from the download are left in
                                ' place, because nothing is deleted.
                                For Each fd As DataColumn In dtGeneral.Columns
                                    ' Column 0 is written only on a new row, so an existing
                                    ' local row keeps its key value.
                                    If fd.Ordinal = 0 AndAlso drGeneral.RowState <> DataRowState.Added Then Continue For
                                    If arrCols.Contains(fd.ColumnName.ToLower) Then Continue For
                                    drGeneral(fd) = drMSA(fd.ColumnName)
                                Next
                            Next
                            ' IDENTITY_INSERT is a session setting, so it is issued on the same
                            ' open connection that the adapter's commands use during Update.
                            If blnIdentity Then
                                Using cmSetOn As New SqlClient.SqlCommand("SET IDENTITY_INSERT [" & table.TableName & "] ON", cnGeneral)
                                    cmSetOn.ExecuteNonQuery()
                                End Using
                                ' The insert command must be replaced before Update runs so that
                                ' added rows carry their key.
                                InsertWithKey(daGeneral, cbGeneral, dtGeneral)
                            End If
                            ' Assigning to the function name sets the return value: the number of
                            ' inserted plus updated rows.
                            RecordExistUpdateTable = daGeneral.Update(dtGeneral)
                            ' If Update throws, this step is not reached, and the setting ends
                            ' with the session when the connection is disposed.
                            If blnIdentity Then
                                Using cmSetOff As New SqlClient.SqlCommand("SET IDENTITY_INSERT [" & table.TableName & "] OFF", cnGeneral)
                                    cmSetOff.ExecuteNonQuery()
                                End Using
                            End If

                        End Using
                    End Using

                End Using
            End Using

            cnGeneral.Close()
        End Using
    End Function

    ''' <summary>
    ''' The command builder leaves the identity column out of its INSERT, so a new row would take
    ''' a key of its own and be added again by the next sync: the key in column 0 is added to the
    ''' adapter's INSERT.
    ''' </summary>
    Friend Shared Sub InsertWithKey(daGeneral As SqlClient.SqlDataAdapter, cbGeneral As SqlClient.SqlCommandBuilder, dtGeneral As DataTable)
        ' Column 0 is taken as the key, the same column the matching loop compares.
        Dim strKey As String = dtGeneral.Columns(0).ColumnName
        ' Working on a clone leaves the builder's own generated command unchanged.
        Dim cmInsert As SqlClient.SqlCommand = cbGeneral.GetInsertCommand().Clone()
        ' If the builder already included the key, as for a non-identity column, the adapter keeps
        ' the generated insert.
        If Not cmInsert.CommandText.Contains("[" & strKey & "]") Then
            ' For example, "INSERT INTO [SEX] ([Code], [Name]) VALUES (@p1, @p2)" with key Id
            ' becomes "INSERT INTO [SEX] ([Id], [Code], [Name]) VALUES (@pKey, @p1, @p2)".
            cmInsert.CommandText = cmInsert.CommandText.Replace("] (", "] ([" & strKey & "], ").Replace("VALUES (", "VALUES (@pKey, ")
            ' SourceColumn binds the parameter to each added row's key value when the adapter runs
            ' the insert.
            cmInsert.Parameters.Add(New SqlClient.SqlParameter With {.ParameterName = "@pKey", .SourceColumn = strKey})
            ' Only the insert is replaced, and updates still go through the builder's update
            ' command.
            daGeneral.InsertCommand = cmInsert
        End If
    End Sub
End Class


<ScheduledTask2Attribute("SyncHQSMSData")>
Public Class SyncHQSMSData
    Implements IScheduledTask2

    ''' <summary>
    ''' Follows the same pattern as the PCS task, but downloads through the SMS web method and
    ''' writes to the SMS database.
    ''' </summary>
    Public Function RunTaskAsync(dTriggerTimestamp As Date, dicParameters As System.Collections.Generic.Dictionary(Of String, String), pspServiceProvider As Service.DataContracts.IPluginServiceProvider) As Threading.Tasks.Task Implements Service.DataContracts.IScheduledTask2.RunTaskAsync
        Dim psServices As New PluginServices(pspServiceProvider)

        ' Tables run in this order, and the flag chooses the identity path just as in the PCS
        ' task.
        SyncHQSMSDataTable(psServices, "Suburb", True)
        SyncHQSMSDataTable(psServices, "State", True)

        SyncHQSMSDataTable(psServices, "Group", True)
        SyncHQSMSDataTable(psServices, "CompanyType", True)

        SyncHQSMSDataTable(psServices, "Company", False)

        SyncHQSMSDataTable(psServices, "Cypher", False)
        SyncHQSMSDataTable(psServices, "ProductException", False)
        SyncHQSMSDataTable(psServices, "ProductLocation", False)
        SyncHQSMSDataTable(psServices, "ProductArea", False)

        SyncHQSMSDataTable(psServices, "ProductLocation", False)
        SyncHQSMSDataTable(psServices, "ProductPackaging", False)
        SyncHQSMSDataTable(psServices, "ProductType", False)
        SyncHQSMSDataTable(psServices, "Product", False)

        Return Task.CompletedTask
    End Function

    Sub SyncHQSMSDataTable(psServices As PluginServices, strTableName As String, blnIdentity As Boolean)
        ' The exclusion list is read through the SMS config service, not the Config property, but
        ' the same substring rule applies.
        If InStr(psServices.ConfigService.SmsConfigValue("AppAutoUpdateURLSMSExcludeTable"), strTableName) > 0 Then Exit Sub

        Using psPCSWS As New Valtatia.Plugins.GeneralTasks.PCSWS.PCSWebServices
            psPCSWS.Url = psServices.Config.DefaultHQWebService

            ' GetDataSetSMS queries the headquarters SMS data. The first table is renamed because
            ' later statements use its name.
            Using dsResult As DataSet = psPCSWS.GetDataSetSMS("SELECT * FROM [" + strTableName + "]")
                dsResult.Tables(0).TableName = strTableName

                ' The SMS connection string selects the SMS field exclusions, unless it equals the
                ' PCS connection string.
                RecordExistUpdateTable(psServices, dsResult.Tables(0), blnIdentity, psServices.DatabaseService.SmsConnectionString)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' This body repeats the PCS class's RecordExistUpdateTable, so a change to the merge rules
    ''' must be made in both.
    ''' </summary>
    Public Shared Function RecordExistUpdateTable(ByVal psServices As PluginServices, ByVal table As DataTable, ByVal blnIdentity As Boolean, ByVal strCNString As String) As Integer
        Dim strSQL As String
        Dim arrCols As New List(Of String)
        If strCNString = psServices.DatabaseService.PcsConnectionString Then
            arrCols.AddRange(psServices.Config.AppAutoUpdateURLPCSExcludeFields.ToLower.Split(New Char() {";"c, "|"c, ","c}, StringSplitOptions.RemoveEmptyEntries))
        Else
            arrCols.AddRange(psServices.Config.AppAutoUpdateURLSMSExcludeFields.ToLower.Split(New Char() {";"c, "|"c, ","c}, StringSplitOptions.RemoveEmptyEntries))
        End If

        Using cnGeneral As New SqlClient.SqlConnection(strCNString)
            cnGeneral.Open()
            strSQL = "SELECT * FROM [" & table.TableName & "]"
            Using cmUpdate As New SqlClient.SqlCommand(strSQL, cnGeneral)
                Using daGeneral As New SqlClient.SqlDataAdapter(cmUpdate)
                    Using cbGeneral As New SqlClient.SqlCommandBuilder(daGeneral)
                        cbGeneral.GetInsertCommand()
                        cbGeneral.GetUpdateCommand()

                        Using dtGeneral As New DataTable
                            daGeneral.Fill(dtGeneral)

                            For Each drMSA As DataRow In table.Rows
                                Dim drGeneral As DataRow = Nothing
                                For Each drGen As DataRow In dtGeneral.Rows
                                    ' As in the PCS version, rows pair on column 0, and the first
                                    ' local match wins.
                                    If drGen(0) = drMSA(0) Then
                                        drGeneral = drGen
                                        Exit For
                                    End If
                                Next
                                If drGeneral Is Nothing Then
                                    drGeneral = dtGeneral.NewRow
                                    dtGeneral.Rows.Add(drGeneral)
                                End If

                                For Each fd As DataColumn In dtGeneral.Columns
                                    ' An existing row's key is never overwritten, and only a new
                                    ' row receives column 0 from the download.
                                    If fd.Ordinal = 0 AndAlso drGeneral.RowState <> DataRowState.Added Then Continue For
                                    If arrCols.Contains(fd.ColumnName.ToLower) Then Continue For
                                    drGeneral(fd) = drMSA(fd.ColumnName)
                                Next
                            Next
                            ' The identity insert runs on the same connection as Update, because
                            ' IDENTITY_INSERT applies per session.
                            If blnIdentity Then
                                Using cmSetOn As New SqlClient.SqlCommand("SET IDENTITY_INSERT [" & table.TableName & "] ON", cnGeneral)
                                    cmSetOn.ExecuteNonQuery()
                                End Using
                                ' The key-column insert rewrite is shared with the PCS task
                                ' through its Friend Shared method.
                                SyncHQPCSData.InsertWithKey(daGeneral, cbGeneral, dtGeneral)
                            End If
                            RecordExistUpdateTable = daGeneral.Update(dtGeneral)
                            If blnIdentity Then
                                Using cmSetOff As New SqlClient.SqlCommand("SET IDENTITY_INSERT [" & table.TableName & "] OFF", cnGeneral)
                                    cmSetOff.ExecuteNonQuery()
                                End Using
                            End If

                        End Using
                    End Using

                End Using
            End Using

            cnGeneral.Close()
        End Using
    End Function

End Class
