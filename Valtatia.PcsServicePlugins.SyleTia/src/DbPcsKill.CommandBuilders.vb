' Builds the ADO.NET commands and in-memory tables used to read and write rows of the [Kill]
' table. Every command is bound to the caller's connection and transaction and uses the shared
' SQLTIMEOUT. All of them except the temp-table drop are returned unexecuted. Count and select
' take caller-written WHERE and ORDER BY fragments. Insert, update and delete come with typed but
' empty parameters that the caller fills before running. The LoadFrom helpers then run a command
' and turn its rows into DbPcsKill objects. The same column list is repeated in the SELECT,
' INSERT, UPDATE, parameter lists and bulk merge table, so a column change must be made in all of
' them.
Imports System.ComponentModel
Imports System.Data.SqlClient

Partial Public Class DbPcsKill
	Implements INotifyPropertyChanged

    ''' <summary>
    ''' Drops the session temp table #Source. It must run on the same connection, and inside the
    ''' same transaction, as the session that created it, because a # table exists only in that
    ''' session. If #Source does not exist, SQL Server raises an error, which ExecuteNonQuery
    ''' surfaces as a SqlException.
    ''' </summary>
    Protected Shared Sub DropSourceTempTable(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction)
        Dim strSQL As String =
            "DROP TABLE [#Source]"

        Using scCommand As New SqlCommand(strSQL, scConnection, stTransaction)
            ' CommandTimeout is in seconds and applies only to this statement; the connection's
            ' own timeout is separate.
            scCommand.CommandTimeout = SQLTIMEOUT
            scCommand.ExecuteNonQuery()
        End Using
    End Sub

    ''' <summary>
    ''' Builds an empty DataTable with one column per [Kill] column, in the same order and with the
    ''' same names as the SELECT list in CreateSelect. This lets a row read from the table line up
    ''' with this shape column for column. The .NET types follow the SQL types used for the
    ''' parameters below: Long for BIGINT, Short for SMALLINT, Int32 for INT, Decimal for MONEY,
    ''' SMALLMONEY and DECIMAL, Boolean for BIT, and String for NVARCHAR.
    ''' </summary>
    Protected Shared Function CreateBulkMergeTable() As DataTable
        Dim dtDataTable As New DataTable("Kill")
        ' fldKillNumber is included here, unlike in the INSERT, because merge rows must carry the
        ' existing key to be matched against the table.
        dtDataTable.Columns.Add("fldKillNumber", GetType(Long))
        dtDataTable.Columns.Add("fldKillNLISNo", GetType(String))
        dtDataTable.Columns.Add("fldKillDate", GetType(Date))
        dtDataTable.Columns.Add("fldKillWeight", GetType(Decimal))
        dtDataTable.Columns.Add("fldKillFatScore", GetType(Short))
        dtDataTable.Columns.Add("fldOperatorCode", GetType(Short))
        dtDataTable.Columns.Add("fldKillNLISExported", GetType(Boolean))
        dtDataTable.Columns.Add("fldRFID", GetType(String))
        dtDataTable.Columns.Add("fldGradeCode", GetType(String))
        dtDataTable.Columns.Add("fldBruiseRight", GetType(String))
        dtDataTable.Columns.Add("fldBruiseLeft", GetType(String))
        dtDataTable.Columns.Add("fldBodyNo", GetType(Int32))
        dtDataTable.Columns.Add("fldMSAOSS", GetType(Short))
        dtDataTable.Columns.Add("fldMSAFatDist", GetType(Boolean))
        dtDataTable.Columns.Add("fldMSAHumpHeight", GetType(Short))
        dtDataTable.Columns.Add("fldMSADNABarcode", GetType(String))
        dtDataTable.Columns.Add("fldMSAMeatColour", GetType(String))
        dtDataTable.Columns.Add("fldMSAPHU", GetType(Decimal))
        dtDataTable.Columns.Add("fldMSAAUSMB", GetType(Decimal))
        dtDataTable.Columns.Add("fldMSAMB", GetType(Int32))
        dtDataTable.Columns.Add("fldKillTrim", GetType(Int32))
        dtDataTable.Columns.Add("fldKillDentition", GetType(Int32))
        dtDataTable.Columns.Add("fldKillNote", GetType(String))
        dtDataTable.Columns.Add("fldPriceAdjust", GetType(Decimal))
        dtDataTable.Columns.Add("fldMuscleScore", GetType(String))
        dtDataTable.Columns.Add("fldLotID", GetType(Long))
        dtDataTable.Columns.Add("fldKillRightSideWeight", GetType(Decimal))
        dtDataTable.Columns.Add("fldKillLeftSideWeight", GetType(Decimal))
        dtDataTable.Columns.Add("fldMSABoningGroup", GetType(String))
        dtDataTable.Columns.Add("fldEarTag", GetType(String))
        dtDataTable.Columns.Add("fldKillNLISUploadNo", GetType(String))
        dtDataTable.Columns.Add("fldKillLeftCondemedReason", GetType(String))
        dtDataTable.Columns.Add("fldKillLeftCondemed", GetType(String))
        dtDataTable.Columns.Add("fldKillRightCondemedReason", GetType(String))
        dtDataTable.Columns.Add("fldKillRightCondemed", GetType(String))
        dtDataTable.Columns.Add("fldKillTailtag", GetType(String))
        dtDataTable.Columns.Add("fldKillTareWeight", GetType(Decimal))
        dtDataTable.Columns.Add("fldKillDataModified", GetType(Boolean))
        dtDataTable.Columns.Add("fldMSAGradeCode", GetType(Short))
        dtDataTable.Columns.Add("fldMSARib", GetType(Short))
        dtDataTable.Columns.Add("fldMSARibFat", GetType(Short))
        dtDataTable.Columns.Add("fldMSAEMA", GetType(Short))
        dtDataTable.Columns.Add("fldMSAFatColour", GetType(Short))
        dtDataTable.Columns.Add("fldMSALoinTemp", GetType(Decimal))
        dtDataTable.Columns.Add("fldMSAGrader", GetType(String))
        dtDataTable.Columns.Add("fldKillSex", GetType(String))
        dtDataTable.Columns.Add("fldMSAChainNo", GetType(Int32))
        dtDataTable.Columns.Add("fldMSAHidePullerDamage", GetType(Int32))
        dtDataTable.Columns.Add("fldMSAFailMisc", GetType(Int32))
        dtDataTable.Columns.Add("fldMSAButtShape", GetType(String))
        dtDataTable.Columns.Add("fldMSAWeightClass", GetType(Int32))
        dtDataTable.Columns.Add("fldMSAIndex", GetType(Int32))
        dtDataTable.Columns.Add("fldMSAFatClass", GetType(String))
        dtDataTable.Columns.Add("fldKillDamageNote", GetType(String))
        dtDataTable.Columns.Add("fldKillDestinationID", GetType(Long))
        dtDataTable.Columns.Add("fldKillLiveWgt", GetType(Decimal))
        ' These two names have no fld prefix, matching the column names as they appear in the SQL
        ' statements below.
        dtDataTable.Columns.Add("KillRFIDRight", GetType(String))
        dtDataTable.Columns.Add("KillRFIDLeft", GetType(String))
        dtDataTable.Columns.Add("fldKillStampHalal", GetType(Boolean))
        dtDataTable.Columns.Add("fldKillStampAA", GetType(Boolean))
        dtDataTable.Columns.Add("fldKillGroupCode", GetType(String))

        ' The extra trailing column is not a [Kill] column. It sits after every real column, so
        ' the first columns still match the SELECT order, and it holds a per-row Boolean flag for
        ' the merge.
        dtDataTable.Columns.Add(BULK_MERGE_MODIFIED_FLAG_FIELD, GetType(Boolean))
        Return dtDataTable
    End Function

        ''' <summary>
        ''' Shaped for bulk deletes. It holds only the key column, with the same name and type as in
        ''' the merge table, so each row identifies one [Kill] row by fldKillNumber.
        ''' </summary>
        Protected Shared Function CreateBulkDeleteTable() As DataTable
        Dim dtDataTable As New DataTable("Kill")
        dtDataTable.Columns.Add("fldKillNumber", GetType(Long))

        Return dtDataTable
    End Function

    ''' <summary>
    ''' ExecuteScalar returns the first column of the first row, Nothing when the result set is
    ''' empty, and DBNull.Value when that cell is SQL NULL. For a CreateCount command it is a boxed
    ''' Integer, and for a CreateInsert command it is the new key as a boxed Long.
    ''' </summary>
    Protected Shared Function LoadFromScalar(ByVal scCommand As SqlCommand) As Object
        Return scCommand.ExecuteScalar()
    End Function

    ''' <summary>
    ''' Runs the reader and builds a DbPcsKill from the first row only, passing the positioned
    ''' reader to the reader-taking constructor. Any further rows are ignored, and Nothing is
    ''' returned when the query yields no rows. The command itself is not disposed here; that stays
    ''' with the caller.
    ''' </summary>
    Protected Shared Function LoadFromCommand(ByVal scCommand As SqlCommand) As DbPcsKill
        Dim dbTarget As DbPcsKill = Nothing
        Using dtReader As SqlDataReader = scCommand.ExecuteReader()
            Try
                If dtReader.Read() Then
                    dbTarget = New DbPcsKill(dtReader)
                End If
            Finally
                ' The reader is closed in Finally, so it is released even when the constructor
                ' throws, and the connection is free for the next command before the function
                ' returns.
                dtReader.Close()
            End Try
        End Using
        Return dbTarget
    End Function

    ''' <summary>
    ''' Same as LoadFromCommand, but it builds one DbPcsKill per row in reader order. An empty
    ''' result gives an empty list, never Nothing. With a CreateSelect command and a sort array, the
    ''' list follows that ORDER BY.
    ''' </summary>
    Protected Shared Function LoadFromCommandList(ByVal scCommand As SqlCommand) As List(Of DbPcsKill)
        Dim lstTargets As New List(Of DbPcsKill)
        Using dtReader As SqlDataReader = scCommand.ExecuteReader()
            Try
                Do While dtReader.Read
                    lstTargets.Add(New DbPcsKill(dtReader))
                Loop
            Finally
                dtReader.Close()
            End Try
        End Using
        Return lstTargets
    End Function

    ''' <summary>
    ''' Creates a parameter whose value is already set, for use with the where fragments passed to
    ''' CreateCount and CreateSelect. No Size is given, so for NVarChar the size is taken from the
    ''' value at execution time. To send SQL NULL, pass DBNull.Value: a value of Nothing leaves the
    ''' parameter unset, and SQL Server then reports it as not supplied.
    ''' </summary>
    Protected Shared Function CreateParam(ByVal strName As String, ByVal sdtType As SqlDbType, ByVal objValue As Object) As SqlParameter
        Return New SqlParameter(strName, sdtType) With {
            .Value = objValue
        }
    End Function

    ''' <summary>
    ''' Returns a COUNT(*) command over [Kill] filtered by the same fragment rules as CreateSelect.
    ''' It is meant to be run through LoadFromScalar. A Nothing or empty where array counts every
    ''' row.
    ''' </summary>
    Protected Shared Function CreateCount(ByVal astrWhere() As String, ByVal aspParams() As SqlParameter, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand
        Dim strSQL As String =
            "SELECT COUNT(*)" & vbCrLf &
            "FROM [Kill]"

        If (Not (astrWhere Is Nothing)) AndAlso (astrWhere.Length > 0) Then
            ' Each fragment is wrapped in parentheses and the fragments are joined with AND. This
            ' keeps an OR inside one fragment from widening the others. Example: {"[fldLotID] =
            ' @Lot", "[fldKillDate] >= @From"} gives WHERE ([fldLotID] = @Lot) then a new line and
            ' AND ([fldKillDate] >= @From). Fragments are inserted as raw SQL text, so any values
            ' in them should be parameter names supplied through aspParams.
            strSQL &= vbCrLf & "WHERE (" & String.Join(")" & vbCrLf & "AND (", astrWhere) & ")"
        End If

        Dim scCommand As New SqlCommand(strSQL, scConnection, stTransaction)
        scCommand.CommandTimeout = SQLTIMEOUT
        If (Not (aspParams Is Nothing) AndAlso aspParams.Length > 0) Then
            ' A SqlParameter can belong to only one command's collection at a time; AddRange
            ' throws ArgumentException otherwise. The same parameter objects therefore cannot be
            ' attached to a count command and a select command at once.
            scCommand.Parameters.AddRange(aspParams)
        End If
        Return scCommand
    End Function

    ''' <summary>
    ''' Convenience overload. The limit of -1 takes the no-TOP branch below, so every matching row
    ''' is returned.
    ''' </summary>
    Protected Shared Function CreateSelect(ByVal astrWhere() As String, ByVal aspParams() As SqlParameter, ByVal astrSort() As String, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand
        Return CreateSelect(astrWhere, aspParams, astrSort, -1, scConnection, stTransaction)
    End Function

    Protected Shared Function CreateSelect(ByVal astrWhere() As String, ByVal aspParams() As SqlParameter, ByVal astrSort() As String, ByVal intLimit As Integer, ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand
        Dim strSQL As String
        ' Any negative limit means no limit. 0 gives SELECT TOP (0) and returns no rows, and 25
        ' gives SELECT TOP (25). The number comes from an Integer, so the text inserted is always
        ' a plain number.
        If intLimit < 0 Then
            strSQL = "SELECT "
        Else
            strSQL = "SELECT TOP (" & intLimit & ") "
        End If
        ' The column order here is the order the reader presents to the DbPcsKill constructor. It
        ' must stay in step with CreateBulkMergeTable.
        strSQL &=
            "[fldKillNumber], [fldKillNLISNo], [fldKillDate], [fldKillWeight], [fldKillFatScore], [fldOperatorCode], [fldKillNLISExported], [fldRFID], [fldGradeCode], [fldBruiseRight], [fldBruiseLeft], [fldBodyNo], [fldMSAOSS], [fldMSAFatDist], [fldMSAHumpHeight], [fldMSADNABarcode], [fldMSAMeatColour], [fldMSAPHU], [fldMSAAUSMB], [fldMSAMB], [fldKillTrim], [fldKillDentition], [fldKillNote], [fldPriceAdjust], [fldMuscleScore], [fldLotID], [fldKillRightSideWeight], [fldKillLeftSideWeight], [fldMSABoningGroup], [fldEarTag], [fldKillNLISUploadNo], [fldKillLeftCondemedReason], [fldKillLeftCondemed], [fldKillRightCondemedReason], [fldKillRightCondemed], [fldKillTailtag], [fldKillTareWeight], [fldKillDataModified], [fldMSAGradeCode], [fldMSARib], [fldMSARibFat], [fldMSAEMA], [fldMSAFatColour], [fldMSALoinTemp], [fldMSAGrader], [fldKillSex], [fldMSAChainNo], [fldMSAHidePullerDamage], [fldMSAFailMisc], [fldMSAButtShape], [fldMSAWeightClass], [fldMSAIndex], [fldMSAFatClass], [fldKillDamageNote], [fldKillDestinationID], [fldKillLiveWgt], [KillRFIDRight], [KillRFIDLeft], [fldKillStampHalal], [fldKillStampAA], [fldKillGroupCode]" & vbCrLf &
            "FROM [Kill]"

        If (Not (astrWhere Is Nothing)) AndAlso (astrWhere.Length > 0) Then
            strSQL &= vbCrLf & "WHERE (" & String.Join(")" & vbCrLf & "AND (", astrWhere) & ")"
        End If
        ' Sort fragments are joined with commas. For example, {"[fldKillDate] DESC",
        ' "[fldKillNumber]"} gives ORDER BY [fldKillDate] DESC, [fldKillNumber]. Without a sort,
        ' SQL Server guarantees no row order, so TOP can return any matching subset.
        If (Not (astrSort Is Nothing)) AndAlso (astrSort.Length > 0) Then
            strSQL &= vbCrLf & "ORDER BY " & String.Join(", ", astrSort)
        End If

        Dim scCommand As New SqlCommand(strSQL, scConnection, stTransaction)
        scCommand.CommandTimeout = SQLTIMEOUT
        If (Not (aspParams Is Nothing) AndAlso aspParams.Length > 0) Then
            scCommand.Parameters.AddRange(aspParams)
        End If
        Return scCommand
    End Function

    ''' <summary>
    ''' Builds a single-row INSERT that leaves out fldKillNumber, so the database produces the key.
    ''' The new key is returned as the batch's only result, which suits LoadFromScalar. Each
    ''' parameter is added with a type but no value, and the caller must set every Value
    ''' (DBNull.Value for NULL) before executing, or SQL Server reports a missing parameter.
    ''' </summary>
    Protected Shared Function CreateInsert(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand
        ' OUTPUT INTO a table variable, followed by a SELECT from it, returns the generated key.
        ' Unlike a bare OUTPUT clause, this form is still accepted when the target table has
        ' enabled triggers. The @Output column is BIGINT to match the key's Long type.
        Dim strSQL As String =
            "DECLARE @Output TABLE([fldKillNumber] BIGINT);" & vbCrLf &
            "INSERT INTO [Kill] ([fldKillNLISNo], [fldKillDate], [fldKillWeight], [fldKillFatScore], [fldOperatorCode], [fldKillNLISExported], [fldRFID], [fldGradeCode], [fldBruiseRight], [fldBruiseLeft], [fldBodyNo], [fldMSAOSS], [fldMSAFatDist], [fldMSAHumpHeight], [fldMSADNABarcode], [fldMSAMeatColour], [fldMSAPHU], [fldMSAAUSMB], [fldMSAMB], [fldKillTrim], [fldKillDentition], [fldKillNote], [fldPriceAdjust], [fldMuscleScore], [fldLotID], [fldKillRightSideWeight], [fldKillLeftSideWeight], [fldMSABoningGroup], [fldEarTag], [fldKillNLISUploadNo], [fldKillLeftCondemedReason], [fldKillLeftCondemed], [fldKillRightCondemedReason], [fldKillRightCondemed], [fldKillTailtag], [fldKillTareWeight], [fldKillDataModified], [fldMSAGradeCode], [fldMSARib], [fldMSARibFat], [fldMSAEMA], [fldMSAFatColour], [fldMSALoinTemp], [fldMSAGrader], [fldKillSex], [fldMSAChainNo], [fldMSAHidePullerDamage], [fldMSAFailMisc], [fldMSAButtShape], [fldMSAWeightClass], [fldMSAIndex], [fldMSAFatClass], [fldKillDamageNote], [fldKillDestinationID], [fldKillLiveWgt], [KillRFIDRight], [KillRFIDLeft], [fldKillStampHalal], [fldKillStampAA], [fldKillGroupCode])" & vbCrLf &
            "OUTPUT INSERTED.[fldKillNumber] INTO @Output" & vbCrLf &
            "VALUES (@fldKillNLISNo, @fldKillDate, @fldKillWeight, @fldKillFatScore, @fldOperatorCode, @fldKillNLISExported, @fldRFID, @fldGradeCode, @fldBruiseRight, @fldBruiseLeft, @fldBodyNo, @fldMSAOSS, @fldMSAFatDist, @fldMSAHumpHeight, @fldMSADNABarcode, @fldMSAMeatColour, @fldMSAPHU, @fldMSAAUSMB, @fldMSAMB, @fldKillTrim, @fldKillDentition, @fldKillNote, @fldPriceAdjust, @fldMuscleScore, @fldLotID, @fldKillRightSideWeight, @fldKillLeftSideWeight, @fldMSABoningGroup, @fldEarTag, @fldKillNLISUploadNo, @fldKillLeftCondemedReason, @fldKillLeftCondemed, @fldKillRightCondemedReason, @fldKillRightCondemed, @fldKillTailtag, @fldKillTareWeight, @fldKillDataModified, @fldMSAGradeCode, @fldMSARib, @fldMSARibFat, @fldMSAEMA, @fldMSAFatColour, @fldMSALoinTemp, @fldMSAGrader, @fldKillSex, @fldMSAChainNo, @fldMSAHidePullerDamage, @fldMSAFailMisc, @fldMSAButtShape, @fldMSAWeightClass, @fldMSAIndex, @fldMSAFatClass, @fldKillDamageNote, @fldKillDestinationID, @fldKillLiveWgt, @KillRFIDRight, @KillRFIDLeft, @fldKillStampHalal, @fldKillStampAA, @fldKillGroupCode);" & vbCrLf &
            "SELECT * FROM @Output"

        Dim scCommand As New SqlCommand(strSQL, scConnection, stTransaction)
        scCommand.CommandTimeout = SQLTIMEOUT
        ' The parameter names must match the placeholders in VALUES exactly. SqlClient binds by
        ' name, so the order in which they are added does not matter.
        scCommand.Parameters.Add("@fldKillNLISNo", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@fldKillDate", SqlDbType.DateTime)
        ' MONEY keeps four decimal places, so Decimal values with more places are rounded by the
        ' server.
        scCommand.Parameters.Add("@fldKillWeight", SqlDbType.Money)
        scCommand.Parameters.Add("@fldKillFatScore", SqlDbType.SmallInt)
        scCommand.Parameters.Add("@fldOperatorCode", SqlDbType.SmallInt)
        scCommand.Parameters.Add("@fldKillNLISExported", SqlDbType.Bit)
        scCommand.Parameters.Add("@fldRFID", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@fldGradeCode", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@fldBruiseRight", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@fldBruiseLeft", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@fldBodyNo", SqlDbType.Int)
        scCommand.Parameters.Add("@fldMSAOSS", SqlDbType.SmallInt)
        scCommand.Parameters.Add("@fldMSAFatDist", SqlDbType.Bit)
        scCommand.Parameters.Add("@fldMSAHumpHeight", SqlDbType.SmallInt)
        scCommand.Parameters.Add("@fldMSADNABarcode", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@fldMSAMeatColour", SqlDbType.NVarChar)
        ' SMALLMONEY only holds values up to about plus or minus 214,748.3647 with four decimal
        ' places. A larger value makes the statement fail with an overflow error rather than being
        ' clipped.
        scCommand.Parameters.Add("@fldMSAPHU", SqlDbType.SmallMoney)
        scCommand.Parameters.Add("@fldMSAAUSMB", SqlDbType.SmallMoney)
        scCommand.Parameters.Add("@fldMSAMB", SqlDbType.Int)
        scCommand.Parameters.Add("@fldKillTrim", SqlDbType.Int)
        scCommand.Parameters.Add("@fldKillDentition", SqlDbType.Int)
        scCommand.Parameters.Add("@fldKillNote", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@fldPriceAdjust", SqlDbType.SmallMoney)
        scCommand.Parameters.Add("@fldMuscleScore", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@fldLotID", SqlDbType.BigInt)
        scCommand.Parameters.Add("@fldKillRightSideWeight", SqlDbType.Money)
        scCommand.Parameters.Add("@fldKillLeftSideWeight", SqlDbType.Money)
        scCommand.Parameters.Add("@fldMSABoningGroup", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@fldEarTag", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@fldKillNLISUploadNo", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@fldKillLeftCondemedReason", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@fldKillLeftCondemed", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@fldKillRightCondemedReason", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@fldKillRightCondemed", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@fldKillTailtag", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@fldKillTareWeight", SqlDbType.Money)
        scCommand.Parameters.Add("@fldKillDataModified", SqlDbType.Bit)
        scCommand.Parameters.Add("@fldMSAGradeCode", SqlDbType.SmallInt)
        scCommand.Parameters.Add("@fldMSARib", SqlDbType.SmallInt)
        scCommand.Parameters.Add("@fldMSARibFat", SqlDbType.SmallInt)
        scCommand.Parameters.Add("@fldMSAEMA", SqlDbType.SmallInt)
        scCommand.Parameters.Add("@fldMSAFatColour", SqlDbType.SmallInt)
        scCommand.Parameters.Add("@fldMSALoinTemp", SqlDbType.SmallMoney)
        scCommand.Parameters.Add("@fldMSAGrader", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@fldKillSex", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@fldMSAChainNo", SqlDbType.Int)
        scCommand.Parameters.Add("@fldMSAHidePullerDamage", SqlDbType.Int)
        scCommand.Parameters.Add("@fldMSAFailMisc", SqlDbType.Int)
        scCommand.Parameters.Add("@fldMSAButtShape", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@fldMSAWeightClass", SqlDbType.Int)
        scCommand.Parameters.Add("@fldMSAIndex", SqlDbType.Int)
        scCommand.Parameters.Add("@fldMSAFatClass", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@fldKillDamageNote", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@fldKillDestinationID", SqlDbType.BigInt)
        ' This is the only parameter typed as Decimal. Precision and Scale are left unset, so they
        ' are taken from the value supplied.
        scCommand.Parameters.Add("@fldKillLiveWgt", SqlDbType.Decimal)
        scCommand.Parameters.Add("@KillRFIDRight", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@KillRFIDLeft", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@fldKillStampHalal", SqlDbType.Bit)
        scCommand.Parameters.Add("@fldKillStampAA", SqlDbType.Bit)
        scCommand.Parameters.Add("@fldKillGroupCode", SqlDbType.NVarChar)

        Return scCommand
    End Function

    ''' <summary>
    ''' Builds an UPDATE that overwrites every non-key column of one row from its parameters. A
    ''' caller changing one field must therefore fill all the others with the row's current values,
    ''' or they are overwritten with whatever the parameters hold. If no row has the given key,
    ''' nothing changes, and ExecuteNonQuery returns 0 rather than raising an error.
    ''' </summary>
    Protected Shared Function CreateUpdate(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand
        Dim strSQL As String =
            "UPDATE [Kill]" & vbCrLf &
            "SET [fldKillNLISNo] = @fldKillNLISNo, [fldKillDate] = @fldKillDate, [fldKillWeight] = @fldKillWeight, [fldKillFatScore] = @fldKillFatScore, [fldOperatorCode] = @fldOperatorCode, [fldKillNLISExported] = @fldKillNLISExported, [fldRFID] = @fldRFID, [fldGradeCode] = @fldGradeCode, [fldBruiseRight] = @fldBruiseRight, [fldBruiseLeft] = @fldBruiseLeft, [fldBodyNo] = @fldBodyNo, [fldMSAOSS] = @fldMSAOSS, [fldMSAFatDist] = @fldMSAFatDist, [fldMSAHumpHeight] = @fldMSAHumpHeight, [fldMSADNABarcode] = @fldMSADNABarcode, [fldMSAMeatColour] = @fldMSAMeatColour, [fldMSAPHU] = @fldMSAPHU, [fldMSAAUSMB] = @fldMSAAUSMB, [fldMSAMB] = @fldMSAMB, [fldKillTrim] = @fldKillTrim, [fldKillDentition] = @fldKillDentition, [fldKillNote] = @fldKillNote, [fldPriceAdjust] = @fldPriceAdjust, [fldMuscleScore] = @fldMuscleScore, [fldLotID] = @fldLotID, [fldKillRightSideWeight] = @fldKillRightSideWeight, [fldKillLeftSideWeight] = @fldKillLeftSideWeight, [fldMSABoningGroup] = @fldMSABoningGroup, [fldEarTag] = @fldEarTag, [fldKillNLISUploadNo] = @fldKillNLISUploadNo, [fldKillLeftCondemedReason] = @fldKillLeftCondemedReason, [fldKillLeftCondemed] = @fldKillLeftCondemed, [fldKillRightCondemedReason] = @fldKillRightCondemedReason, [fldKillRightCondemed] = @fldKillRightCondemed, [fldKillTailtag] = @fldKillTailtag, [fldKillTareWeight] = @fldKillTareWeight, [fldKillDataModified] = @fldKillDataModified, [fldMSAGradeCode] = @fldMSAGradeCode, [fldMSARib] = @fldMSARib, [fldMSARibFat] = @fldMSARibFat, [fldMSAEMA] = @fldMSAEMA, [fldMSAFatColour] = @fldMSAFatColour, [fldMSALoinTemp] = @fldMSALoinTemp, [fldMSAGrader] = @fldMSAGrader, [fldKillSex] = @fldKillSex, [fldMSAChainNo] = @fldMSAChainNo, [fldMSAHidePullerDamage] = @fldMSAHidePullerDamage, [fldMSAFailMisc] = @fldMSAFailMisc, [fldMSAButtShape] = @fldMSAButtShape, [fldMSAWeightClass] = @fldMSAWeightClass, [fldMSAIndex] = @fldMSAIndex, [fldMSAFatClass] = @fldMSAFatClass, [fldKillDamageNote] = @fldKillDamageNote, [fldKillDestinationID] = @fldKillDestinationID, [fldKillLiveWgt] = @fldKillLiveWgt, [KillRFIDRight] = @KillRFIDRight, [KillRFIDLeft] = @KillRFIDLeft, [fldKillStampHalal] = @fldKillStampHalal, [fldKillStampAA] = @fldKillStampAA, [fldKillGroupCode] = @fldKillGroupCode" & vbCrLf &
            "WHERE ([fldKillNumber] = @fldKillNumber)"

        Dim scCommand As New SqlCommand(strSQL, scConnection, stTransaction)
        scCommand.CommandTimeout = SQLTIMEOUT
        ' The key parameter is used only in the WHERE clause. fldKillNumber itself is never
        ' assigned, so a row's key cannot be changed through this command.
        scCommand.Parameters.Add("@fldKillNumber", SqlDbType.BigInt)
        scCommand.Parameters.Add("@fldKillNLISNo", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@fldKillDate", SqlDbType.DateTime)
        ' The types here mirror CreateInsert one for one. A type change on a column must be made
        ' in both commands and in CreateBulkMergeTable.
        scCommand.Parameters.Add("@fldKillWeight", SqlDbType.Money)
        scCommand.Parameters.Add("@fldKillFatScore", SqlDbType.SmallInt)
        scCommand.Parameters.Add("@fldOperatorCode", SqlDbType.SmallInt)
        scCommand.Parameters.Add("@fldKillNLISExported", SqlDbType.Bit)
        scCommand.Parameters.Add("@fldRFID", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@fldGradeCode", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@fldBruiseRight", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@fldBruiseLeft", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@fldBodyNo", SqlDbType.Int)
        scCommand.Parameters.Add("@fldMSAOSS", SqlDbType.SmallInt)
        scCommand.Parameters.Add("@fldMSAFatDist", SqlDbType.Bit)
        scCommand.Parameters.Add("@fldMSAHumpHeight", SqlDbType.SmallInt)
        scCommand.Parameters.Add("@fldMSADNABarcode", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@fldMSAMeatColour", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@fldMSAPHU", SqlDbType.SmallMoney)
        scCommand.Parameters.Add("@fldMSAAUSMB", SqlDbType.SmallMoney)
        scCommand.Parameters.Add("@fldMSAMB", SqlDbType.Int)
        scCommand.Parameters.Add("@fldKillTrim", SqlDbType.Int)
        scCommand.Parameters.Add("@fldKillDentition", SqlDbType.Int)
        scCommand.Parameters.Add("@fldKillNote", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@fldPriceAdjust", SqlDbType.SmallMoney)
        scCommand.Parameters.Add("@fldMuscleScore", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@fldLotID", SqlDbType.BigInt)
        scCommand.Parameters.Add("@fldKillRightSideWeight", SqlDbType.Money)
        scCommand.Parameters.Add("@fldKillLeftSideWeight", SqlDbType.Money)
        scCommand.Parameters.Add("@fldMSABoningGroup", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@fldEarTag", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@fldKillNLISUploadNo", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@fldKillLeftCondemedReason", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@fldKillLeftCondemed", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@fldKillRightCondemedReason", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@fldKillRightCondemed", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@fldKillTailtag", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@fldKillTareWeight", SqlDbType.Money)
        scCommand.Parameters.Add("@fldKillDataModified", SqlDbType.Bit)
        scCommand.Parameters.Add("@fldMSAGradeCode", SqlDbType.SmallInt)
        scCommand.Parameters.Add("@fldMSARib", SqlDbType.SmallInt)
        scCommand.Parameters.Add("@fldMSARibFat", SqlDbType.SmallInt)
        scCommand.Parameters.Add("@fldMSAEMA", SqlDbType.SmallInt)
        scCommand.Parameters.Add("@fldMSAFatColour", SqlDbType.SmallInt)
        scCommand.Parameters.Add("@fldMSALoinTemp", SqlDbType.SmallMoney)
        scCommand.Parameters.Add("@fldMSAGrader", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@fldKillSex", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@fldMSAChainNo", SqlDbType.Int)
        scCommand.Parameters.Add("@fldMSAHidePullerDamage", SqlDbType.Int)
        scCommand.Parameters.Add("@fldMSAFailMisc", SqlDbType.Int)
        scCommand.Parameters.Add("@fldMSAButtShape", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@fldMSAWeightClass", SqlDbType.Int)
        scCommand.Parameters.Add("@fldMSAIndex", SqlDbType.Int)
        scCommand.Parameters.Add("@fldMSAFatClass", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@fldKillDamageNote", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@fldKillDestinationID", SqlDbType.BigInt)
        scCommand.Parameters.Add("@fldKillLiveWgt", SqlDbType.Decimal)
        scCommand.Parameters.Add("@KillRFIDRight", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@KillRFIDLeft", SqlDbType.NVarChar)
        scCommand.Parameters.Add("@fldKillStampHalal", SqlDbType.Bit)
        scCommand.Parameters.Add("@fldKillStampAA", SqlDbType.Bit)
        scCommand.Parameters.Add("@fldKillGroupCode", SqlDbType.NVarChar)

        Return scCommand
    End Function

    ''' <summary>
    ''' Deletes at most one row, the one whose fldKillNumber equals the parameter. The caller sets
    ''' the parameter's Value before executing and can check the ExecuteNonQuery result, which is 0
    ''' when the key is absent and 1 when the row was removed.
    ''' </summary>
    Protected Shared Function CreateDelete(ByVal scConnection As SqlConnection, ByVal stTransaction As SqlTransaction) As SqlCommand
        Dim strSQL As String =
            "DELETE FROM [Kill]" & vbCrLf &
            "WHERE [fldKillNumber] = @fldKillNumber"

        Dim scCommand As New SqlCommand(strSQL, scConnection, stTransaction)
        scCommand.CommandTimeout = SQLTIMEOUT
        ' This is the same key name and BIGINT type used by CreateUpdate and by the column in
        ' CreateBulkDeleteTable.
        scCommand.Parameters.Add("@fldKillNumber", SqlDbType.BigInt)

        Return scCommand
    End Function

End Class
