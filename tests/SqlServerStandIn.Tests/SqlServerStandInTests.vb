''' <summary>The database path the jobs rest on, through System.Data.SqlClient against the SQL Server stand-in.</summary>
Public Class SqlServerStandInTests

    Private Const CONNECTION As String = "Data Source=127.0.0.1,14330;Initial Catalog=PCS;User ID=sa;Password=standin"

    Private Shared Function Run(scConnection As SqlConnection, strSql As String, Optional stTransaction As SqlTransaction = Nothing) As Object
        Using scCommand As New SqlCommand(strSql, scConnection, stTransaction)
            Return scCommand.ExecuteScalar()
        End Using
    End Function

    <Fact>
    Public Sub ParameterisedInsertReadsBackTypedValues()
        Using scConnection As New SqlConnection(CONNECTION)
            scConnection.Open()
            Run(scConnection, "CREATE TABLE [#Typed] ([ID] INT IDENTITY(1,1) PRIMARY KEY CLUSTERED, [Big] BIGINT, [Small] SMALLINT, [Flag] BIT, [Amount] DECIMAL(18,2), [Ratio] FLOAT, [Weight] REAL, " &
                "[Name] NVARCHAR(50), [Note] NVARCHAR(MAX), [Stamp] DATETIME, [Day] DATE, [Token] UNIQUEIDENTIFIER, [Data] VARBINARY(MAX), [Price] MONEY)")
            Dim gToken As Guid = Guid.NewGuid()
            Dim lngID As Long
            Using scInsert As New SqlCommand("INSERT INTO dbo.[#Typed] ([Big], [Small], [Flag], [Amount], [Ratio], [Weight], [Name], [Note], [Stamp], [Day], [Token], [Data], [Price])" & vbCrLf &
                    "VALUES (@Big, @Small, @Flag, @Amount, @Ratio, @Weight, @Name, @Note, @Stamp, @Day, @Token, @Data, @Price)" & vbCrLf & "SELECT SCOPE_IDENTITY()", scConnection)
                scInsert.Parameters.Add("@Big", SqlDbType.BigInt).Value = 9000000000L
                scInsert.Parameters.Add("@Small", SqlDbType.SmallInt).Value = CShort(-7)
                scInsert.Parameters.Add("@Flag", SqlDbType.Bit).Value = True
                scInsert.Parameters.Add("@Amount", SqlDbType.Decimal).Value = 1234.56D
                scInsert.Parameters.Add("@Ratio", SqlDbType.Float).Value = 0.25
                scInsert.Parameters.Add("@Weight", SqlDbType.Real).Value = 1.5F
                scInsert.Parameters.Add("@Name", SqlDbType.NVarChar).Value = DBNull.Value
                scInsert.Parameters.Add("@Note", SqlDbType.NVarChar).Value = New String("x"c, 5000)
                scInsert.Parameters.Add("@Stamp", SqlDbType.DateTime).Value = New DateTime(2024, 2, 29, 13, 45, 10)
                scInsert.Parameters.Add("@Day", SqlDbType.Date).Value = New DateTime(2024, 3, 1)
                scInsert.Parameters.Add("@Token", SqlDbType.UniqueIdentifier).Value = gToken
                scInsert.Parameters.Add("@Data", SqlDbType.VarBinary).Value = New Byte() {1, 2, 255}
                scInsert.Parameters.Add("@Price", SqlDbType.Money).Value = 19.99D
                lngID = CLng(scInsert.ExecuteScalar())
            End Using
            Assert.Equal(1L, lngID)
            Using scSelect As New SqlCommand("SELECT TOP (1) [ID], [Big], [Small], [Flag], [Amount], [Ratio], [Weight], ISNULL([Name], N'none') + N'!' AS [Shout], [Note], [Stamp], [Day], [Token], [Data], [Price] FROM [#Typed] WITH (NOLOCK) WHERE [ID] = @ID ORDER BY [ID]", scConnection)
                scSelect.Parameters.AddWithValue("@ID", CInt(lngID))
                Using drData As SqlDataReader = scSelect.ExecuteReader()
                    Assert.True(drData.Read())
                    Assert.Equal(1, drData.GetInt32(0))
                    Assert.Equal(9000000000L, drData.GetInt64(1))
                    Assert.Equal(CShort(-7), drData.GetInt16(2))
                    Assert.True(drData.GetBoolean(3))
                    Assert.Equal(1234.56D, drData.GetDecimal(4))
                    Assert.Equal(0.25, drData.GetDouble(5))
                    Assert.Equal(1.5F, drData.GetFloat(6))
                    Assert.Equal("none!", drData.GetString(drData.GetOrdinal("Shout")))
                    Assert.Equal(5000, drData.GetString(8).Length)
                    Assert.Equal(New DateTime(2024, 2, 29, 13, 45, 10), drData.GetDateTime(9))
                    Assert.Equal(New DateTime(2024, 3, 1), drData.GetDateTime(10))
                    Assert.Equal(gToken, drData.GetGuid(11))
                    Assert.Equal(New Byte() {1, 2, 255}, DirectCast(drData("Data"), Byte()))
                    Assert.Equal(19.99D, drData.GetDecimal(13))
                    Assert.False(drData.Read())
                End Using
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub RolledBackTransactionAndErrorsLeaveNoRows()
        Using scConnection As New SqlConnection(CONNECTION)
            scConnection.Open()
            Run(scConnection, "CREATE TABLE #Rolled ([ID] INT NOT NULL PRIMARY KEY, [Name] NVARCHAR(20))")
            Using stTransaction As SqlTransaction = scConnection.BeginTransaction()
                Run(scConnection, "INSERT INTO #Rolled ([ID], [Name]) VALUES (1, N'gone')", stTransaction)
                Dim exDuplicate = Assert.Throws(Of SqlException)(Sub() Run(scConnection, "INSERT INTO #Rolled ([ID], [Name]) VALUES (1, N'twice')", stTransaction))
                Assert.Equal(2627, exDuplicate.Number)
                ' The failed statement does not end the transaction.
                Assert.Equal(1, CInt(Run(scConnection, "SELECT COUNT(*) FROM #Rolled", stTransaction)))
                stTransaction.Rollback()
            End Using
            Assert.Equal(0, CInt(Run(scConnection, "SELECT COUNT(*) FROM #Rolled")))
            Dim exMissing = Assert.Throws(Of SqlException)(Sub() Run(scConnection, "SELECT * FROM [NoSuchTable]"))
            Assert.Contains("nosuchtable", exMissing.Message)
        End Using
    End Sub

    <Fact>
    Public Sub BulkCopiedSourceMergesWithOutput()
        Using scConnection As New SqlConnection(CONNECTION)
            scConnection.Open()
            Run(scConnection, "CREATE TABLE [#Target] ([ID] BIGINT IDENTITY(1,1) NOT NULL, [Name] NVARCHAR(50), [Qty] INT)" & vbCrLf &
                "INSERT INTO [#Target] ([Name], [Qty]) VALUES (N'kept', 1), (N'old', 2), (N'dropped', 3)")
            Run(scConnection, "CREATE TABLE [#Source] ([ID] BIGINT, [Name] VARCHAR(MAX), [Qty] INT, [__RecordIndex__] BIGINT IDENTITY(0, 1), [__MODIFIED__] BIT NOT NULL)")
            Dim dtSource As New DataTable()
            dtSource.Columns.Add("ID", GetType(Long)) : dtSource.Columns.Add("Name", GetType(String))
            dtSource.Columns.Add("Qty", GetType(Integer)) : dtSource.Columns.Add("__MODIFIED__", GetType(Boolean))
            dtSource.Rows.Add(1L, "kept", 1, False)
            dtSource.Rows.Add(2L, "new name", 20, True)
            dtSource.Rows.Add(DBNull.Value, "added", 4, True)
            Using bcSource As New SqlBulkCopy(scConnection)
                bcSource.DestinationTableName = "#Source"
                For Each dcColumn As DataColumn In dtSource.Columns
                    bcSource.ColumnMappings.Add(New SqlBulkCopyColumnMapping(dcColumn.ColumnName, dcColumn.ColumnName))
                Next
                bcSource.WriteToServer(dtSource)
            End Using
            Dim dicActions As New Dictionary(Of String, String)
            Using scMerge As New SqlCommand("DECLARE @Output TABLE([ID] BIGINT, [__Action__] NVARCHAR(10), [__RecordIndex__] BIGINT);" & vbCrLf &
                    "MERGE INTO [#Target] AS d USING [#Source] AS s ON (d.[ID] = s.[ID])" & vbCrLf &
                    "WHEN NOT MATCHED BY TARGET THEN INSERT ([Name], [Qty]) VALUES (s.[Name], s.[Qty])" & vbCrLf &
                    "WHEN NOT MATCHED BY SOURCE THEN DELETE" & vbCrLf &
                    "WHEN MATCHED AND [__MODIFIED__] = 1 THEN UPDATE SET d.[Name] = s.[Name], d.[Qty] = s.[Qty]" & vbCrLf &
                    "OUTPUT INSERTED.[ID], $action, s.[__RecordIndex__] INTO @Output;" & vbCrLf & "SELECT * FROM @Output", scConnection)
                Using drMerge As SqlDataReader = scMerge.ExecuteReader()
                    While drMerge.Read()
                        dicActions(drMerge.GetString(1)) = If(drMerge.IsDBNull(0), "-", CStr(drMerge.GetInt64(0))) & "/" & If(drMerge.IsDBNull(2), "-", CStr(drMerge.GetInt64(2)))
                    End While
                End Using
            End Using
            Assert.Equal(New Dictionary(Of String, String) From {{"INSERT", "4/2"}, {"UPDATE", "2/1"}, {"DELETE", "-/-"}}, dicActions)
            Dim lstRows As New List(Of String)
            Using drTarget As SqlDataReader = New SqlCommand("SELECT [Name] + ':' + CONVERT(NVARCHAR(10), [Qty]) FROM [#Target] ORDER BY [ID]", scConnection).ExecuteReader()
                While drTarget.Read() : lstRows.Add(drTarget.GetString(0)) : End While
            End Using
            Assert.Equal({"kept:1", "new name:20", "added:4"}, lstRows)
        End Using
    End Sub

End Class
