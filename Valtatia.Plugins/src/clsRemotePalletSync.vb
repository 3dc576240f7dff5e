' Copies pallet records from remote supplier databases into the local PalletRemote table. The
' local database lists active pallet sync targets in xDBSynch, and each target gives a connection
' string and a supplier code. For each target, the highest PalletRemotePalletID already stored for
' that supplier is read. The remote database is then queried for pallets with a higher ID whose
' transactions fall within the past year, and those rows are bulk inserted locally. SyncData
' processes every listed target in turn, while SyncData_1 reads all targets but syncs only one,
' and both log errors instead of raising them.
Imports System.Data.SqlClient
Imports Valtatia.Logging

''' <summary>
''' Holds only connection strings, and each sync call opens and closes its own connections, so one
''' instance can serve repeated runs.
''' </summary>
Public Class clsRemotePalletSync
    ''' <summary>
    ''' Connection string of the local database, which supplies the xDBSynch targets and the
    ''' last-synced IDs and receives the bulk insert.
    ''' </summary>
    Dim m_strConnectionString_PCS As String
    Dim m_strConnectionString_SMS As String

    Sub New(ByVal strPCSConnection As String, ByVal strSMSConnection As String)
        m_strConnectionString_PCS = strPCSConnection
        m_strConnectionString_SMS = strSMSConnection
    End Sub

    Public Sub SyncData()

        Dim strURL As String = ""
        Dim strSupplierCode As String = "REMOTE"
        Dim lgPalletID As Long = 0

        Try

            Using sqlConn As New SqlConnection(m_strConnectionString_PCS)
                sqlConn.Open()

                Dim objDtSet As DataSet

                Using sqlComm As SqlCommand = SqlCommandFactory.Create("SELECT DBSynchURL, DBSynchSupplierCode FROM xDBSynch WHERE (DBSynchIsActive = 1) AND (DBSynchIsPallet = 1)", sqlConn, Nothing)
                    Dim sqlDtAdptr As New SqlDataAdapter(sqlComm)
                    objDtSet = New DataSet

                    ' The target list is loaded fully into a DataSet, and its command is disposed,
                    ' before the loop runs further commands on the same open sqlConn.
                    sqlDtAdptr.Fill(objDtSet, "tTransactions")
                End Using

                Dim recRow As DataRow

                For Each recRow In objDtSet.Tables(0).Rows

                    ' These are direct assignments from the row, so a null URL or supplier code
                    ' throws a cast error. The outer Catch logs that error, and the loop ends for
                    ' all remaining targets.
                    strURL = recRow("DBSynchURL")
                    strSupplierCode = recRow("DBSynchSupplierCode")
                    ' This is reset for each target, so a supplier with no rows in PalletRemote
                    ' starts from 0 and receives every remote pallet in the date window.
                    lgPalletID = 0

                    'Gets last palletID synced for specific supplier
                    Using sqlComm_0 As SqlCommand = SqlCommandFactory.Create("SELECT TOP (1) PalletRemotePalletID FROM PalletRemote WHERE (PalletRemoteSupplierCode = @PalletRemoteSupplierCode) ORDER BY PalletRemotePalletID DESC", sqlConn, Nothing)

                        sqlComm_0.Parameters.AddWithValue("@PalletRemoteSupplierCode", strSupplierCode)

                        Using rec As SqlDataReader = sqlComm_0.ExecuteReader


                            While rec.Read

                                If Not (rec(0) Is DBNull.Value) Then
                                    ' This is the watermark for the next query. If the last stored
                                    ' ID is 500, the remote query asks for fldPalletID > 500, so
                                    ' pallets already copied are not fetched again.
                                    lgPalletID = rec(0)
                                End If

                            End While

                            rec.Close()

                        End Using

                    End Using

                    Dim objDtSet_remote As DataSet

                    'Gets last pallet synced pallets after last synced palletID of provided supplier
                    Using sqlConn_remote As New SqlConnection(strURL)
                        sqlConn_remote.Open()

                        ' The date window is written into the SQL text from the local clock: from
                        ' the start of the day one year ago through 23:59:59 today, read by
                        ' CONVERT style 102. The supplier code comes back as a constant column, so
                        ' every copied row is tagged with this target's code. NEWID() gives each
                        ' row a fresh key.
                        Using sqlComm_remote As SqlCommand = SqlCommandFactory.Create("SELECT NEWID() AS PalletRemoteID, PalletDetails.fldPalletID AS PalletRemotePalletID, PalletDetails.fldTransactionID AS PalletRemoteSerial, [TRANSACTION].fldProductCode AS PalletRemoteProductCode, [TRANSACTION].fldTransactionDateTime As PalletRemoteDate, [TRANSACTION].fldTransactionExpiryDate As PalletRemoteExpDate, [TRANSACTION].fldTransactionPieces As PalletRemotePieces, [TRANSACTION].fldTransactionNetWeight AS PalletRemoteWeight,@PalletRemoteSupplierCode AS PalletRemoteSupplierCode, [TRANSACTION].fldExternalSerial AS PalletRemoteExternalSerial From PalletDetails INNER Join [TRANSACTION] ON PalletDetails.fldTransactionID = [TRANSACTION].fldTransactionID INNER JOIN PALLET ON PalletDetails.fldPalletID = PALLET.fldPalletID WHERE (PalletDetails.fldPalletID > @fldPalletID) AND ([TRANSACTION].fldTransactionDateTime BETWEEN CONVERT(DATETIME, '" & Format(Now.AddYears(-1), "yyyy-MM-dd") & " 00:00:00', 102) AND CONVERT(DATETIME, '" & Format(Now, "yyyy-MM-dd") & " 23:59:59', 102)) ORDER BY PalletRemotePalletID DESC", sqlConn_remote, Nothing)

                            sqlComm_remote.Parameters.AddWithValue("@PalletRemoteSupplierCode", strSupplierCode)
                            sqlComm_remote.Parameters.AddWithValue("@fldPalletID", lgPalletID)

                            Dim sqlDtAdptr_remote As New SqlDataAdapter(sqlComm_remote)
                            objDtSet_remote = New DataSet

                            ' The whole result is read into memory before the remote connection
                            ' closes, so the bulk insert works from this local copy.
                            sqlDtAdptr_remote.Fill(objDtSet_remote, "PalletDetails")

                        End Using

                        sqlConn_remote.Close()

                    End Using

                    'If records found to sync, sync records
                    If objDtSet_remote.Tables(0).Rows.Count > 0 Then

                        'Sync the records using bulk insert for speed
                        Using sqlConn_local As New SqlConnection(m_strConnectionString_PCS)
                            sqlConn_local.Open()

                            Using bulkCopy As New SqlBulkCopy(sqlConn_local)
                                ' No column mappings are set, so SqlBulkCopy matches source
                                ' columns to PalletRemote by position. The SELECT list order above
                                ' must therefore match the table's column order.
                                bulkCopy.DestinationTableName = "PalletRemote"

                                Try
                                    ' A failed write is logged and swallowed here, so the loop
                                    ' continues with the next target. The next run recomputes the
                                    ' watermark from whichever rows were stored.
                                    bulkCopy.WriteToServer(objDtSet_remote.Tables(0))
                                Catch ex As Exception
                                    Log.LogError("BulkCopy : ", ex.ToString)
                                End Try

                            End Using

                            sqlConn_local.Close()
                        End Using

                    End If


                Next

                ' The outer sqlConn stays open for the whole loop, so each target's bulk insert
                ' runs on a second, separate local connection.
                sqlConn.Close()
            End Using


        Catch ex As Exception
            ' This catches failures in reading targets, reading watermarks or querying remotes,
            ' and it stops processing of any targets not yet reached.
            Log.LogError("SyncData : ", ex.ToString)
        End Try

    End Sub

    ''' <summary>
    ''' Single-target variant: reads every active target but keeps the URL and supplier code from
    ''' the last rows read, where a null column leaves the earlier value in place. It then syncs
    ''' only that one target.
    ''' </summary>
    Public Sub SyncData_1()

        Dim strURL As String = ""
        ' Stays as the supplier code when no xDBSynch row supplies a non-null one, and it is then
        ' used for both the watermark lookup and the row tagging.
        Dim strSupplierCode As String = "REMOTE"
        Dim lgPalletID As Long = 0

        Try

            Using sqlConn As New SqlConnection(m_strConnectionString_PCS)
                sqlConn.Open()

                Using sqlComm As SqlCommand = SqlCommandFactory.Create("SELECT DBSynchURL, DBSynchSupplierCode FROM xDBSynch WHERE (DBSynchIsActive = 1) AND (DBSynchIsPallet = 1)", sqlConn, Nothing)

                    Using rec As SqlDataReader = sqlComm.ExecuteReader

                        While rec.Read

                            If Not (rec("DBSynchURL") Is DBNull.Value) Then
                                strURL = rec("DBSynchURL")
                            End If

                            If Not (rec("DBSynchSupplierCode") Is DBNull.Value) Then
                                strSupplierCode = rec("DBSynchSupplierCode")
                            End If

                        End While

                        rec.Close()

                    End Using

                End Using

                ' With no target rows, or only null URLs, this returns before any watermark lookup
                ' or remote connection.
                If String.IsNullOrEmpty(strURL) Then
                    Exit Sub
                End If

                Using sqlComm_0 As SqlCommand = SqlCommandFactory.Create("SELECT TOP (1) PalletRemotePalletID FROM PalletRemote WHERE (PalletRemoteSupplierCode = @PalletRemoteSupplierCode) ORDER BY PalletRemotePalletID DESC", sqlConn, Nothing)

                    sqlComm_0.Parameters.AddWithValue("@PalletRemoteSupplierCode", strSupplierCode)

                    Using rec As SqlDataReader = sqlComm_0.ExecuteReader

                        While rec.Read

                            If Not (rec(0) Is DBNull.Value) Then
                                ' The same watermark rule as in SyncData applies, and it stays 0
                                ' when this supplier has no stored rows.
                                lgPalletID = rec(0)
                            End If

                        End While

                        rec.Close()

                    End Using

                End Using

                ' The local connection is closed before the remote one opens, so the bulk insert
                ' below opens a new local connection.
                sqlConn.Close()
            End Using

            Dim objDtSet_remote As DataSet

            'Gets last pallet synced pallets after last synced palletID of provided supplier
            Using sqlConn_remote As New SqlConnection(strURL)
                sqlConn_remote.Open()

                ' This uses the same query, date window and column order as in SyncData, so the
                ' same positional match with PalletRemote applies.
                Using sqlComm_remote As SqlCommand = SqlCommandFactory.Create("SELECT NEWID() AS PalletRemoteID, PalletDetails.fldPalletID AS PalletRemotePalletID, PalletDetails.fldTransactionID AS PalletRemoteSerial, [TRANSACTION].fldProductCode AS PalletRemoteProductCode, [TRANSACTION].fldTransactionDateTime As PalletRemoteDate, [TRANSACTION].fldTransactionExpiryDate As PalletRemoteExpDate, [TRANSACTION].fldTransactionPieces As PalletRemotePieces, [TRANSACTION].fldTransactionNetWeight AS PalletRemoteWeight,@PalletRemoteSupplierCode AS PalletRemoteSupplierCode, [TRANSACTION].fldExternalSerial AS PalletRemoteExternalSerial From PalletDetails INNER Join [TRANSACTION] ON PalletDetails.fldTransactionID = [TRANSACTION].fldTransactionID INNER JOIN PALLET ON PalletDetails.fldPalletID = PALLET.fldPalletID WHERE (PalletDetails.fldPalletID > @fldPalletID) AND ([TRANSACTION].fldTransactionDateTime BETWEEN CONVERT(DATETIME, '" & Format(Now.AddYears(-1), "yyyy-MM-dd") & " 00:00:00', 102) AND CONVERT(DATETIME, '" & Format(Now, "yyyy-MM-dd") & " 23:59:59', 102)) ORDER BY PalletRemotePalletID DESC", sqlConn_remote, Nothing)

                    sqlComm_remote.Parameters.AddWithValue("@PalletRemoteSupplierCode", strSupplierCode)
                    sqlComm_remote.Parameters.AddWithValue("@fldPalletID", lgPalletID)

                    Dim sqlDtAdptr_remote As New SqlDataAdapter(sqlComm_remote)
                    objDtSet_remote = New DataSet

                    sqlDtAdptr_remote.Fill(objDtSet_remote, "PalletDetails")

                End Using

                sqlConn_remote.Close()

            End Using

            'If records found to sync, sync records

            If objDtSet_remote.Tables(0).Rows.Count > 0 Then

                'Sync the records using bulk insert for speed
                Using sqlConn_local As New SqlConnection(m_strConnectionString_PCS)
                    sqlConn_local.Open()

                    Using bulkCopy As New SqlBulkCopy(sqlConn_local)
                        bulkCopy.DestinationTableName = "PalletRemote"

                        Try
                            ' A failure here is logged and swallowed, so the method returns
                            ' normally and the next call retries from the unchanged watermark.
                            bulkCopy.WriteToServer(objDtSet_remote.Tables(0))
                        Catch ex As Exception
                            Log.LogError("BulkCopy : ", ex.ToString)
                        End Try

                    End Using

                    sqlConn_local.Close()
                End Using

            End If

        Catch ex As Exception
            ' Logs remote connection or query errors under the same SyncData label that the
            ' multi-target method uses.
            Log.LogError("SyncData : ", ex.ToString)
        End Try

    End Sub


End Class
