' Creates and drops the connection-scoped temp table #Source, which stages kill records for bulk
' merge and delete work, and runs SQL commands that build DbPcsKill records from data readers.
' Both create methods use the same table name. On one connection, #Source must therefore be
' dropped with DropSourceTempTableAsync before either create runs again, or SQL Server reports
' that the table already exists. Every command runs on the caller's connection and optional
' transaction, so the temp table lasts only as long as that session. The load helpers build one
' record from the first row, or a list from every row.
Imports System.Data.SqlClient
Imports Newtonsoft.Json
Imports System.ComponentModel

Partial Public Class DbPcsKill
    Implements INotifyPropertyChanged


#Region "Bulk Merge Methods"

    Protected Shared Async Function CreateMergeSourceTempTableAsync(scConnection As SqlConnection, stTransaction As SqlTransaction) As Task
        ' Besides the record's own columns, __RecordIndex__ is an identity that numbers staged
        ' rows 0, 1, 2 and so on in insertion order. __MODIFIED__ is NOT NULL, so every row
        ' inserted into the table must supply a value for it.
        Const SQL As String =
            "CREATE TABLE [#Source] ([fldKillNumber] BIGINT, [fldKillNLISNo] VARCHAR(MAX), [fldKillDate] DATETIME, [fldKillWeight] MONEY, [fldKillFatScore] SMALLINT, [fldOperatorCode] SMALLINT, [fldKillNLISExported] BIT, [fldRFID] VARCHAR(MAX), [fldGradeCode] VARCHAR(MAX), [fldBruiseRight] VARCHAR(MAX), [fldBruiseLeft] VARCHAR(MAX), [fldBodyNo] INT, [fldMSAOSS] SMALLINT, [fldMSAFatDist] BIT, [fldMSAHumpHeight] SMALLINT, [fldMSADNABarcode] VARCHAR(MAX), [fldMSAMeatColour] VARCHAR(MAX), [fldMSAPHU] SMALLMONEY, [fldMSAAUSMB] SMALLMONEY, [fldMSAMB] INT, [fldKillTrim] INT, [fldKillDentition] INT, [fldKillNote] NVARCHAR(MAX), [fldPriceAdjust] SMALLMONEY, [fldMuscleScore] VARCHAR(MAX), [fldLotID] BIGINT, [fldKillRightSideWeight] MONEY, [fldKillLeftSideWeight] MONEY, [fldMSABoningGroup] VARCHAR(MAX), [fldEarTag] VARCHAR(MAX), [fldKillNLISUploadNo] VARCHAR(MAX), [fldKillLeftCondemedReason] VARCHAR(MAX), [fldKillLeftCondemed] VARCHAR(MAX), [fldKillRightCondemedReason] VARCHAR(MAX), [fldKillRightCondemed] VARCHAR(MAX), [fldKillTailtag] VARCHAR(MAX), [fldKillTareWeight] MONEY, [fldKillDataModified] BIT, [fldMSAGradeCode] SMALLINT, [fldMSARib] SMALLINT, [fldMSARibFat] SMALLINT, [fldMSAEMA] SMALLINT, [fldMSAFatColour] SMALLINT, [fldMSALoinTemp] SMALLMONEY, [fldMSAGrader] VARCHAR(MAX), [fldKillSex] VARCHAR(MAX), [fldMSAChainNo] INT, [fldMSAHidePullerDamage] INT, [fldMSAFailMisc] INT, [fldMSAButtShape] VARCHAR(MAX), [fldMSAWeightClass] INT, [fldMSAIndex] INT, [fldMSAFatClass] VARCHAR(MAX), [fldKillDamageNote] VARCHAR(MAX), [fldKillDestinationID] BIGINT, [fldKillLiveWgt] DECIMAL(29,9), [KillRFIDRight] NVARCHAR(MAX), [KillRFIDLeft] NVARCHAR(MAX), [fldKillStampHalal] BIT, [fldKillStampAA] BIT, [fldKillGroupCode] NVARCHAR(MAX), [__RecordIndex__] BIGINT IDENTITY(0, 1), [__MODIFIED__] BIT NOT NULL)"

        Using scCommand As New SqlCommand(SQL, scConnection, stTransaction)
            scCommand.CommandTimeout = SQLTIMEOUT
            Await scCommand.ExecuteNonQueryAsync()
        End Using
    End Function

    Protected Shared Async Function CreateDeleteSourceTempTableAsync(scConnection As SqlConnection, stTransaction As SqlTransaction) As Task
        ' Only the key column is staged for deletes. Because this table is also named #Source, it
        ' cannot exist alongside the merge table on the same connection.
        Const SQL As String =
            "CREATE TABLE [#Source] ([fldKillNumber] BIGINT)"

        Using scCommand As New SqlCommand(SQL, scConnection, stTransaction)
            scCommand.CommandTimeout = SQLTIMEOUT
            Await scCommand.ExecuteNonQueryAsync()
        End Using
    End Function

    Protected Shared Async Function DropSourceTempTableAsync(scConnection As SqlConnection, stTransaction As SqlTransaction) As Task
        Const SQL As String =
            "DROP TABLE [#Source]"

        ' SQL Server raises an error if #Source does not exist in this session, so this should
        ' follow a successful create on the same connection.
        Using scCommand As New SqlCommand(SQL, scConnection, stTransaction)
            scCommand.CommandTimeout = SQLTIMEOUT
            Await scCommand.ExecuteNonQueryAsync()
        End Using
    End Function

#End Region

#Region "Load Methods"

    Protected Shared Async Function LoadFromScalarAsync(scCommand As SqlCommand) As Task(Of Object)
        ' This returns the first column of the first row, or Nothing when the query returns no
        ' rows.
        Return Await scCommand.ExecuteScalarAsync()
    End Function

    Protected Shared Async Function LoadFromCommandAsync(scCommand As SqlCommand) As Task(Of DbPcsKill)
        Dim dbNew As DbPcsKill = Nothing

        Using drData As SqlDataReader = Await scCommand.ExecuteReaderAsync()
            ' Only the first row is read and any further rows are ignored. When no row matches,
            ' the result stays Nothing.
            If Await drData.ReadAsync Then
                dbNew = New DbPcsKill(drData)
            End If
            drData.Close()
        End Using

        Return dbNew
    End Function


    Protected Shared Async Function LoadFromCommandListAsync(scCommand As SqlCommand) As Task(Of List(Of DbPcsKill))
        Dim arrRecords As New List(Of DbPcsKill)

        Using drData As SqlDataReader = Await scCommand.ExecuteReaderAsync()
            While Await drData.ReadAsync
                ' Each row produces a new DbPcsKill read from the reader's current position. An
                ' empty result gives an empty list rather than Nothing.
                arrRecords.Add(New DbPcsKill(drData))
            End While
            drData.Close()
        End Using

        Return arrRecords
    End Function




    ''' <summary>
    ''' Load record using list of WHERE critera and list of SqlParameter's.</summary>
    ''' <param name="lstWhere">List of WHERE criteria, not including 'WHERE'.  e.g "[fldTrackerID] = @fldTrackerID".</param>
    ''' <param name="lstParams">List of SqlParameter's to use with lstWhere.   Parameters names must match exactly.</param>
    ''' <param name="scConnection">SQL Connection.</param>
    ''' <param name="stTransaction">Open SQL Transaction if required.</param>
    ''' <returns></returns>
    Public Shared Async Function LoadByFieldsAsync(lstWhere As List(Of String), lstParams As List(Of SqlParameter), scConnection As SqlConnection, Optional stTransaction As SqlTransaction = Nothing) As Task(Of DbPcsKill)

        ' The lists are converted to arrays, so passing Nothing for lstWhere or lstParams throws
        ' here. The command is disposed after LoadFromCommandAsync finishes, and the caller
        ' receives the first matching record or Nothing.
        Using scCommand As SqlCommand = CreateSelect(lstWhere.ToArray, lstParams.ToArray, Nothing, scConnection, stTransaction)
            Return Await LoadFromCommandAsync(scCommand)
        End Using

    End Function


#End Region

End Class
