' Stands in for Microsoft SQL Server: one client connection speaking TDS 7.4 (pre-login without
' encryption, login7, SQL batches, RPC sp_executesql, transaction manager requests and bulk load),
' each batch run on the PostgreSQL database of the same name.
Imports System.Text.RegularExpressions

Public Class TdsSession
    Implements IDisposable

    Private ReadOnly nsStream As Stream
    Private intPacketSize As Integer = 4096
    Private ncDatabase As NpgsqlConnection
    Private ntTransaction As NpgsqlTransaction
    Private lngTransactionID As Long
    Private strBulkTable As String
    Private blnBrowse As Boolean
    Private msOut As New MemoryStream()
    Private bwOut As New BinaryWriter(msOut, Encoding.Unicode)

    Public Sub New(nsClient As Stream)
        nsStream = nsClient
    End Sub

    Public Sub Run()
        Do
            Dim bytType As Byte = 0, bytStatus As Byte = 0
            Dim abMessage As Byte() = ReadMessage(bytType, bytStatus)
            If abMessage Is Nothing Then Return
            ' Here a reset only rolls back the open transaction and drops temporary tables. SQL
            ' Server's connection reset also restores SET options, the database context and other
            ' session state.
            If (bytStatus And &H18) <> 0 Then ResetConnection()
            Dim br As New BinaryReader(New MemoryStream(abMessage), Encoding.Unicode)
            Select Case bytType
                Case 18 : PreLogin()
                Case 16 : Login(abMessage)
                Case 1
                    SkipAllHeaders(br)
                    ExecuteBatch(Encoding.Unicode.GetString(br.ReadBytes(abMessage.Length - CInt(br.BaseStream.Position))), New List(Of NpgsqlParameter), False)
                Case 3 : Rpc(br)
                Case 14 : TransactionRequest(br)
                Case 7 : BulkLoad(br)
                ' An attention message is only acknowledged. Messages are handled one at a time to
                ' their end, so no running batch is ever cancelled, unlike SQL Server.
                Case 6 : WriteDone(&H20, 0, 0)
            End Select
            Flush()
        Loop
    End Sub

#Region "Packets"
    Private Function ReadMessage(ByRef bytType As Byte, ByRef bytStatus As Byte) As Byte()
        Using msMessage As New MemoryStream()
            Dim abHeader(7) As Byte
            Do
                If Not ReadFully(abHeader) Then Return Nothing
                bytType = abHeader(0)
                bytStatus = bytStatus Or abHeader(1)
                Dim abBody((abHeader(2) * 256 + abHeader(3)) - 9) As Byte
                If Not ReadFully(abBody) Then Return Nothing
                msMessage.Write(abBody, 0, abBody.Length)
                If (abHeader(1) And 1) <> 0 Then Return msMessage.ToArray()
            Loop
        End Using
    End Function

    Private Function ReadFully(abBuffer As Byte()) As Boolean
        Dim intRead As Integer = 0
        While intRead < abBuffer.Length
            Dim intCount As Integer = nsStream.Read(abBuffer, intRead, abBuffer.Length - intRead)
            If intCount = 0 Then Return False
            intRead += intCount
        End While
        Return True
    End Function

    ''' <summary>Sends what was written as one tabular-result message, split into packets.</summary>
    Private Sub Flush()
        Dim abData As Byte() = msOut.ToArray()
        msOut.SetLength(0)
        Dim intOffset As Integer = 0, bytPacket As Byte = 1
        Do
            Dim intChunk As Integer = Math.Min(intPacketSize - 8, abData.Length - intOffset)
            Dim blnLast As Boolean = intOffset + intChunk >= abData.Length
            Dim intLength As Integer = intChunk + 8
            ' Every packet of every connection carries the same SPID, 51. SQL Server puts each
            ' session's own SPID there.
            nsStream.Write({4, CByte(If(blnLast, 1, 0)), CByte(intLength >> 8), CByte(intLength And &HFF), 0, 51, bytPacket, 0}, 0, 8)
            nsStream.Write(abData, intOffset, intChunk)
            intOffset += intChunk : bytPacket = CByte((bytPacket + 1) And &HFF)
            If blnLast Then Exit Do
        Loop
        nsStream.Flush()
    End Sub

    Private Sub SkipAllHeaders(br As BinaryReader)
        Dim intLength As Integer = br.ReadInt32()
        br.ReadBytes(intLength - 4)
    End Sub

    Private Sub WriteBVarChar(strValue As String)
        bwOut.Write(CByte(strValue.Length)) : bwOut.Write(Encoding.Unicode.GetBytes(strValue))
    End Sub

    Private Sub WriteDone(intStatus As Integer, intCommand As Integer, lngCount As Long, Optional bytToken As Byte = &HFD)
        bwOut.Write(bytToken) : bwOut.Write(CUShort(intStatus)) : bwOut.Write(CUShort(intCommand)) : bwOut.Write(lngCount)
    End Sub

    Private Sub WriteEnvChange(bytKind As Byte, abNew As Byte(), abOld As Byte())
        bwOut.Write(CByte(&HE3)) : bwOut.Write(CUShort(3 + abNew.Length + abOld.Length))
        bwOut.Write(bytKind)
        bwOut.Write(CByte(abNew.Length)) : bwOut.Write(abNew)
        bwOut.Write(CByte(abOld.Length)) : bwOut.Write(abOld)
    End Sub

    Private Sub WriteError(intNumber As Integer, strMessage As String)
        Dim abMessage As Byte() = Encoding.Unicode.GetBytes(strMessage)
        bwOut.Write(CByte(&HAA)) : bwOut.Write(CUShort(4 + 1 + 1 + 2 + abMessage.Length + 1 + 1 + 4))
        bwOut.Write(intNumber) : bwOut.Write(CByte(1)) : bwOut.Write(CByte(16))
        bwOut.Write(CUShort(strMessage.Length)) : bwOut.Write(abMessage)
        bwOut.Write(CByte(0)) : bwOut.Write(CByte(0)) : bwOut.Write(1)
    End Sub
#End Region

#Region "Pre-login and login"
    ''' <summary>
    ''' The client's pre-login options are never read: every client gets the same reply, so
    ''' encryption is not negotiated as SQL Server would.
    ''' </summary>
    Private Sub PreLogin()
        ' VERSION, ENCRYPTION = not supported, INSTOPT, MARS = off
        Dim abOptions As Byte() = {0, 0, 21, 0, 6, 1, 0, 27, 0, 1, 2, 0, 28, 0, 1, 4, 0, 29, 0, 1, &HFF}
        bwOut.Write(abOptions)
        bwOut.Write(New Byte() {13, 0, 16, 0, 0, 0, 2, 0, 0})
    End Sub

    Private Function LoginField(abMessage As Byte(), intIndex As Integer) As String
        Dim intOffset As Integer = BitConverter.ToUInt16(abMessage, 36 + intIndex * 4)
        Dim intLength As Integer = BitConverter.ToUInt16(abMessage, 38 + intIndex * 4)
        Return Encoding.Unicode.GetString(abMessage, intOffset, intLength * 2)
    End Function

    Private Sub Login(abMessage As Byte())
        intPacketSize = Math.Max(512, Math.Min(32767, BitConverter.ToInt32(abMessage, 8)))
        Dim strUser As String = LoginField(abMessage, 1)
        Dim intOffset As Integer = BitConverter.ToUInt16(abMessage, 44)
        Dim abPassword(BitConverter.ToUInt16(abMessage, 46) * 2 - 1) As Byte
        For intIndex As Integer = 0 To abPassword.Length - 1
            Dim bytValue As Byte = abMessage(intOffset + intIndex) Xor &HA5
            abPassword(intIndex) = CByte(((bytValue And &HF) << 4) Or (bytValue >> 4))
        Next
        Dim strDatabase As String = LoginField(abMessage, 8)
        If strDatabase = "" Then strDatabase = "master"
        ' Only the one user name and password from Settings are accepted, by SQL authentication.
        ' There is no integrated Windows login as SQL Server offers.
        If strUser <> Settings("User") OrElse Encoding.Unicode.GetString(abPassword) <> Settings("Password") Then
            WriteError(18456, "Login failed for user '" & strUser & "'.")
            WriteDone(2, 0, 0)
            Return
        End If
        Try
            ncDatabase = OpenDatabase(strDatabase)
        Catch ex As Exception
            WriteError(4060, "Cannot open database """ & strDatabase & """ requested by the login. " & ex.Message)
            WriteDone(2, 0, 0)
            Return
        End Try
        WriteStringEnvChange(1, strDatabase)
        WriteEnvChange(7, TdsType.Collation, {})
        WriteStringEnvChange(4, intPacketSize.ToString())
        Dim abProgram As Byte() = Encoding.Unicode.GetBytes("Microsoft SQL Server")
        bwOut.Write(CByte(&HAD)) : bwOut.Write(CUShort(1 + 4 + 1 + abProgram.Length + 4))
        bwOut.Write(CByte(1)) : bwOut.Write(New Byte() {&H74, 0, 0, 4})
        bwOut.Write(CByte(abProgram.Length \ 2)) : bwOut.Write(abProgram)
        bwOut.Write(New Byte() {13, 0, 16, 0})
        WriteDone(0, 0, 0)
    End Sub

    Private Sub WriteStringEnvChange(bytKind As Byte, strValue As String)
        Dim abValue As Byte() = Encoding.Unicode.GetBytes(strValue)
        bwOut.Write(CByte(&HE3)) : bwOut.Write(CUShort(3 + abValue.Length))
        bwOut.Write(bytKind) : bwOut.Write(CByte(strValue.Length)) : bwOut.Write(abValue) : bwOut.Write(CByte(0))
    End Sub

    Private Sub ResetConnection()
        If ntTransaction IsNot Nothing Then ntTransaction.Rollback() : ntTransaction = Nothing
        Using ncDiscard As New NpgsqlCommand("DISCARD TEMP", ncDatabase)
            ncDiscard.ExecuteNonQuery()
        End Using
    End Sub
#End Region

#Region "Requests"
    Private Sub Rpc(br As BinaryReader)
        SkipAllHeaders(br)
        Dim intNameLength As Integer = br.ReadUInt16()
        Dim strProcedure As String = If(intNameLength = &HFFFF, "#" & br.ReadUInt16(), Encoding.Unicode.GetString(br.ReadBytes(intNameLength * 2)))
        ' The request's option flags are skipped, and output parameters are never sent back.
        br.ReadUInt16()
        Dim lstValues As New List(Of Object)
        Dim lstParameters As New List(Of NpgsqlParameter)
        While br.BaseStream.Position < br.BaseStream.Length
            Dim strName As String = Encoding.Unicode.GetString(br.ReadBytes(br.ReadByte() * 2))
            br.ReadByte()
            Dim ttType As TdsType = TdsType.ReadTypeInfo(br)
            Dim objValue As Object = ttType.ReadValue(br)
            lstValues.Add(objValue)
            lstParameters.Add(New NpgsqlParameter(strName.TrimStart("@"c).TrimEnd(), ttType.PgType()) With {.Value = objValue})
        End While
        ' Only sp_executesql, by name or by procedure ID 10, is run. Any other procedure fails
        ' with error 2812 even where SQL Server would run it.
        If strProcedure = "#10" OrElse strProcedure.EndsWith("sp_executesql", StringComparison.OrdinalIgnoreCase) Then
            ' The parameter declaration string is dropped. Each parameter's PostgreSQL type comes
            ' from its TDS type info instead.
            ExecuteBatch(CStr(lstValues(0)), lstParameters.Skip(2).ToList(), True)
        Else
            WriteError(2812, "Could not find stored procedure '" & strProcedure & "'.")
            WriteDone(2, 0, 0, &HFE)
        End If
    End Sub

    Private Sub TransactionRequest(br As BinaryReader)
        SkipAllHeaders(br)
        Dim intRequest As Integer = br.ReadUInt16()
        Dim abID As Byte() = BitConverter.GetBytes(lngTransactionID)
        ' Only begin, commit and rollback are acted on. The isolation level and name in a begin
        ' request are ignored, and any other request just gets a DONE token.
        Select Case intRequest
            Case 5
                ntTransaction = ncDatabase.BeginTransaction()
                lngTransactionID += 1
                WriteEnvChange(8, BitConverter.GetBytes(lngTransactionID), {})
            Case 7, 8
                If ntTransaction IsNot Nothing Then
                    If intRequest = 7 Then ntTransaction.Commit() Else ntTransaction.Rollback()
                    ntTransaction = Nothing
                End If
                WriteEnvChange(CByte(If(intRequest = 7, 9, 10)), {}, abID)
        End Select
        WriteDone(0, 0, 0)
    End Sub

    ''' <summary>Runs a T-SQL batch statement by statement and writes each result, or the first error.</summary>
    Private Sub ExecuteBatch(strSql As String, lstParameters As List(Of NpgsqlParameter), blnProcedure As Boolean)
        Dim bytDone As Byte = If(blnProcedure, CByte(&HFF), CByte(&HFD))
        ' SqlBulkCopy's metadata query and "insert bulk" are recognised only by this exact text,
        ' not parsed as SQL Server would.
        Dim mtBulk As Match = Regex.Match(strSql, "^select @@trancount; SET FMTONLY ON select \* from (.+?) SET FMTONLY OFF", RegexOptions.Singleline)
        Dim mtInsertBulk As Match = Regex.Match(strSql, "^insert bulk (.+?) \(", RegexOptions.Singleline)
        If ntTransaction IsNot Nothing Then ntTransaction.Save("tds_batch")
        Dim strRunning As String = strSql
        ' SqlCommandBuilder's batch turns browse mode on for its SELECT and off again at its end.
        Dim mcBrowse As MatchCollection = Regex.Matches(strSql, "SET\s+NO_BROWSETABLE\s+(ON|OFF)", RegexOptions.IgnoreCase)
        If mcBrowse.Count > 0 Then blnBrowse = mcBrowse.Cast(Of Match).Any(Function(m) m.Groups(1).Value.ToUpperInvariant() = "ON")
        Try
            If mtBulk.Success Then
                BulkMetadata(mtBulk.Groups(1).Value)
            ElseIf mtInsertBulk.Success Then
                strBulkTable = mtInsertBulk.Groups(1).Value
            Else
                For Each stStatement As TSqlRewriter.Statement In TSqlRewriter.Rewrite(strSql)
                    strRunning = stStatement.Sql
                    Using ncCommand As New NpgsqlCommand(stStatement.Sql, ncDatabase, ntTransaction)
                        For Each npParameter As NpgsqlParameter In lstParameters
                            ncCommand.Parameters.Add(npParameter.Clone())
                        Next
                        Using nrReader As NpgsqlDataReader = ncCommand.ExecuteReader(If(blnBrowse, CommandBehavior.KeyInfo, CommandBehavior.Default))
                            If stStatement.CountOnly Then
                                Dim lngCount As Long = 0
                                While nrReader.Read() : lngCount += 1 : End While
                                WriteDone(&H11, 0, lngCount, bytDone)
                            ElseIf nrReader.FieldCount > 0 Then
                                Dim lngRows As Long = WriteResult(nrReader, True, blnBrowse)
                                WriteDone(&H11, &HC1, lngRows, bytDone)
                            Else
                                nrReader.Close()
                                WriteDone(If(nrReader.RecordsAffected >= 0, &H11, 1), 0, Math.Max(0, nrReader.RecordsAffected), bytDone)
                            End If
                        End Using
                    End Using
                Next
            End If
            If ntTransaction IsNot Nothing Then ntTransaction.Release("tds_batch")
            If mcBrowse.Count > 0 Then blnBrowse = mcBrowse(mcBrowse.Count - 1).Groups(1).Value.ToUpperInvariant() = "ON"
            EndBatch(blnProcedure, 0)
        Catch ex As Exception
            If ntTransaction IsNot Nothing Then ntTransaction.Rollback("tds_batch")
            Console.WriteLine("Error: " & ex.Message & vbLf & "  in: " & strSql & vbLf & "  as: " & strRunning)
            Dim peError As PostgresException = TryCast(ex, PostgresException)
            ' Only six SQLSTATE codes map to a SQL Server error number; every other failure is
            ' reported as 50000.
            Dim intNumber As Integer = 50000
            If peError IsNot Nothing Then
                Select Case peError.SqlState
                    Case "23505" : intNumber = 2627
                    Case "42P01" : intNumber = 208
                    Case "42703" : intNumber = 207
                    Case "42601" : intNumber = 102
                    Case "23502" : intNumber = 515
                    Case "23503" : intNumber = 547
                End Select
            End If
            WriteError(intNumber, If(peError IsNot Nothing, peError.MessageText, ex.Message))
            EndBatch(blnProcedure, 2)
        End Try
    End Sub

    Private Sub EndBatch(blnProcedure As Boolean, intStatus As Integer)
        If blnProcedure Then
            bwOut.Write(CByte(&H79)) : bwOut.Write(0)
            WriteDone(intStatus, 0, 0, &HFE)
        Else
            WriteDone(intStatus, 0, 0)
        End If
    End Sub

    ''' <summary>Writes the column metadata and every row of the current result; returns the row count.</summary>
    Private Function WriteResult(nrReader As NpgsqlDataReader, Optional blnWithRows As Boolean = True, Optional blnBrowse As Boolean = False, Optional blnIdentity As Boolean = False) As Long
        Dim lstRows As New List(Of Object())
        While blnWithRows AndAlso nrReader.Read()
            Dim aobjRow(nrReader.FieldCount - 1) As Object
            For intColumn As Integer = 0 To nrReader.FieldCount - 1
                aobjRow(intColumn) = nrReader.GetValue(intColumn)
            Next
            lstRows.Add(aobjRow)
        End While
        Dim attTypes(nrReader.FieldCount - 1) As TdsType
        ' Browse mode (SqlCommandBuilder) also wants each column's table, key and identity; SqlBulkCopy the identity, to leave it to the server.
        Dim lstSchema = If(blnBrowse OrElse blnIdentity, nrReader.GetColumnSchema(), Nothing)
        bwOut.Write(CByte(&H81)) : bwOut.Write(CUShort(nrReader.FieldCount))
        For intColumn As Integer = 0 To nrReader.FieldCount - 1
            Dim intIndex As Integer = intColumn
            attTypes(intColumn) = TdsType.FromColumn(nrReader.GetFieldType(intColumn), nrReader.GetDataTypeName(intColumn), lstRows.Select(Function(r) r(intIndex)))
            ' Every column is flagged nullable whatever its real constraint, unlike SQL Server,
            ' which reports the declared nullability.
            bwOut.Write(0) : bwOut.Write(CUShort(If((blnBrowse OrElse blnIdentity) AndAlso (lstSchema(intColumn).IsIdentity OrElse lstSchema(intColumn).IsAutoIncrement), &H19, &H9)))
            attTypes(intColumn).WriteTypeInfo(bwOut)
            WriteBVarChar(TSqlRewriter.OriginalName(nrReader.GetName(intColumn)))
        Next
        If blnBrowse Then
            Dim lstTables As List(Of String) = lstSchema.Where(Function(c) c.BaseTableName IsNot Nothing).Select(Function(c) TSqlRewriter.OriginalName(c.BaseTableName)).Distinct().ToList()
            Dim abTables As Byte() = lstTables.SelectMany(Function(n) New Byte() {1, CByte(n.Length And &HFF), CByte(n.Length >> 8)}.Concat(Encoding.Unicode.GetBytes(n))).ToArray()
            bwOut.Write(CByte(&HA4)) : bwOut.Write(CUShort(abTables.Length)) : bwOut.Write(abTables)
            Using msInfo As New MemoryStream()
                For Each dcColumn In lstSchema
                    Dim intTable As Integer = If(dcColumn.BaseTableName Is Nothing, 0, lstTables.IndexOf(TSqlRewriter.OriginalName(dcColumn.BaseTableName)) + 1)
                    msInfo.WriteByte(CByte(dcColumn.ColumnOrdinal.Value + 1)) : msInfo.WriteByte(CByte(intTable))
                    msInfo.WriteByte(CByte(If(intTable = 0, 4, 0) Or If(dcColumn.IsKey.GetValueOrDefault(), 8, 0)))
                Next
                bwOut.Write(CByte(&HA5)) : bwOut.Write(CUShort(msInfo.Length)) : bwOut.Write(msInfo.ToArray())
            End Using
        End If
        For Each aobjRow As Object() In lstRows
            bwOut.Write(CByte(&HD1))
            For intColumn As Integer = 0 To aobjRow.Length - 1
                attTypes(intColumn).WriteValue(bwOut, aobjRow(intColumn))
            Next
        Next
        Return lstRows.Count
    End Function
#End Region

#Region "Bulk copy"
    ''' <summary>Answers SqlBulkCopy's first query: @@trancount, the table's columns and their collations.</summary>
    Private Sub BulkMetadata(strTable As String)
        Dim strPgTable As String = TSqlRewriter.Rewrite("SELECT * FROM " & strTable)(0).Sql
        Using ncCommand As New NpgsqlCommand("SELECT " & If(ntTransaction Is Nothing, 0, 1), ncDatabase, ntTransaction)
            Using nrReader = ncCommand.ExecuteReader()
                WriteDone(&H11, &HC1, WriteResult(nrReader), &HFD)
            End Using
        End Using
        Dim lstNames As New List(Of String)
        Using ncCommand As New NpgsqlCommand(strPgTable & " LIMIT 0", ncDatabase, ntTransaction)
            Using nrReader = ncCommand.ExecuteReader(CommandBehavior.KeyInfo)
                WriteResult(nrReader, False, blnIdentity:=True)
                For intColumn As Integer = 0 To nrReader.FieldCount - 1
                    lstNames.Add(TSqlRewriter.OriginalName(nrReader.GetName(intColumn)))
                Next
            End Using
        End Using
        WriteDone(&H1, &HC1, 0)
        Dim strCollations As String = String.Join(" UNION ALL ", lstNames.Select(Function(n, i) "SELECT " & (i + 1) & " AS colid, '" & n.Replace("'", "''") & "'::varchar(128) AS name, NULL::bytea AS tds_collation, NULL::varchar(128) AS collation_name"))
        If lstNames.Count = 0 Then strCollations = "SELECT 0 AS colid, ''::varchar(128) AS name, NULL::bytea AS tds_collation, NULL::varchar(128) AS collation_name LIMIT 0"
        Using ncCommand As New NpgsqlCommand(strCollations, ncDatabase, ntTransaction)
            Using nrReader = ncCommand.ExecuteReader()
                WriteDone(&H11, &HC1, WriteResult(nrReader), &HFD)
            End Using
        End Using
    End Sub

    ''' <summary>Inserts the rows of a bulk-load message into the table named by the preceding "insert bulk".</summary>
    Private Sub BulkLoad(br As BinaryReader)
        Dim lngRows As Long = 0
        Try
            br.ReadByte()
            Dim intColumns As Integer = br.ReadUInt16()
            Dim attTypes(intColumns - 1) As TdsType
            Dim astrNames(intColumns - 1) As String
            For intColumn As Integer = 0 To intColumns - 1
                br.ReadUInt32() : br.ReadUInt16()
                attTypes(intColumn) = TdsType.ReadTypeInfo(br)
                If attTypes(intColumn).Tds = &H63 OrElse attTypes(intColumn).Tds = &H23 OrElse attTypes(intColumn).Tds = &H22 Then br.ReadBytes(br.ReadUInt16() * 2)
                astrNames(intColumn) = Encoding.Unicode.GetString(br.ReadBytes(br.ReadByte() * 2))
            Next
            Dim strInsert As String = TSqlRewriter.Rewrite("INSERT INTO " & strBulkTable & " (" & String.Join(", ", astrNames.Select(Function(n) "[" & n & "]")) & ") VALUES (" & String.Join(", ", astrNames.Select(Function(n, i) "@p" & i)) & ")")(0).Sql
            If ntTransaction IsNot Nothing Then ntTransaction.Save("tds_batch")
            Using ncInsert As New NpgsqlCommand(strInsert, ncDatabase, ntTransaction)
                For intColumn As Integer = 0 To intColumns - 1
                    ncInsert.Parameters.Add(New NpgsqlParameter("p" & intColumn, attTypes(intColumn).PgType()))
                Next
                While br.ReadByte() = &HD1
                    For intColumn As Integer = 0 To intColumns - 1
                        ncInsert.Parameters(intColumn).Value = attTypes(intColumn).ReadValue(br)
                    Next
                    ' Each row goes in by its own INSERT, and the options of the "insert bulk"
                    ' statement are not applied.
                    ncInsert.ExecuteNonQuery()
                    lngRows += 1
                End While
            End Using
            If ntTransaction IsNot Nothing Then ntTransaction.Release("tds_batch")
            WriteDone(&H10, 0, lngRows)
        Catch ex As Exception
            If ntTransaction IsNot Nothing Then ntTransaction.Rollback("tds_batch")
            Console.WriteLine("Bulk load error: " & ex.Message)
            ' Every bulk-load failure is reported under error 4815 with the driver's message.
            WriteError(4815, "Bulk load failed: " & ex.Message)
            WriteDone(2, 0, 0)
        End Try
    End Sub
#End Region

    Public Sub Dispose() Implements IDisposable.Dispose
        If ncDatabase IsNot Nothing Then ncDatabase.Dispose()
    End Sub

End Class
