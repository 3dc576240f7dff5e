' Reads and writes rows of the [TRANSACTION] table, often joined through TransactionAdditional to
' PalletLocation. It looks rows up by external serial, product code and pallet location, totals
' unsold stock, zeroes stock, and inserts or updates single rows. Every method takes a connection
' from the caller and builds its command with SqlCommandFactory.Create, so the caller decides when
' that connection is opened and closed. SaveDefault reads product defaults through
' clsPCSProduct.GetDataSet and passes them to Insert, which returns the new key by reading
' @@Identity on the same connection. Most lookups log failures and return 0 or an empty string,
' while GetUnsoldTransactionRecordByExternalSerial, Insert and Update wrap the error and rethrow
' it as an ApplicationException.
Option Compare Text

Imports Valtatia.Plugins.PlantControlSystem
Imports System.Data.SqlClient
Imports Valtatia.Logging
Imports System.Windows.Forms

Namespace PlantControlSystem
''' <summary>
''' Holds no fields, and every member is Shared, so calls share nothing but the connection the
''' caller passes in.
''' </summary>
Public Class clsPCSTransaction


#Region "Transaction Table Methods"

    ''' <summary>
    ''' Returns every column of each row whose fldExternalSerial matches, with no filter on the sold
    ''' flag, in a DataTable named "Transaction". If no row matches, the table comes back empty
    ''' rather than Nothing.
    ''' </summary>
    Friend Shared Function GetUnsoldTransactionRecordByExternalSerial(ByVal scConnection As SqlClient.SqlConnection, ByVal strExternalSerialNo As String) As DataTable
        Dim dtbGetUnsoldTransactionRecordByExternalSerial As New DataTable("Transaction")

        Try
            Using sqcCommand As SqlClient.SqlCommand = SqlCommandFactory.Create("SELECT * " & _
                                                                                "FROM [Transaction] " & _
                                                                                "WHERE fldExternalSerial=@fldExternalSerial", scConnection, Nothing)
                ' The parameter type is inferred from the String value, which gives NVarChar.
                sqcCommand.Parameters.Add(New SqlClient.SqlParameter("@fldExternalSerial", strExternalSerialNo))

                Using sdaAdapter As New SqlClient.SqlDataAdapter(sqcCommand)
                    ' SqlDataAdapter.Fill opens a closed connection for the read and closes it
                    ' again, unlike the ExecuteReader calls further down, which need a connection
                    ' that is already open.
                    sdaAdapter.Fill(dtbGetUnsoldTransactionRecordByExternalSerial)
                End Using
            End Using
        Catch ex As Exception
            ' Keeps the original exception as InnerException so the SQL error detail reaches the
            ' caller.
            Throw New ApplicationException("clsPCSTransaction.GetTransactionRecordByExternalSerial: Error retrieving data from table ""Transaction"": " & ex.Message, ex)
        End Try

        Return dtbGetUnsoldTransactionRecordByExternalSerial
    End Function

    ''' <summary>
    ''' Finds the newest transaction ID for a product at a pallet location ID by sorting IDs in
    ''' descending order and taking the first one. For example, IDs 12, 40 and 37 for product "P1"
    ''' at location 5 give 40. The method returns 0 when nothing matches or when the query fails.
    ''' </summary>
    Friend Shared Function GetLastTrasactionID(ByVal SqlConnection As SqlClient.SqlConnection, ByVal strProductCode As String, ByVal lngLocationID As Long) As Long
        Dim lngID As Long
        Try

            ' The 0 set here is what the method returns if the reader yields no row or an
            ' exception is logged.
            lngID = 0

            Using sqcCommand As SqlClient.SqlCommand = SqlCommandFactory.Create("SELECT TOP (1) [TRANSACTION].fldTransactionID FROM [TRANSACTION] " & _
                                               "INNER JOIN TransactionAdditional ON [TRANSACTION].fldTransactionID = TransactionAdditional.fldTransactionID " & _
                                               "WHERE (TransactionAdditional.fldPalletLocationID = @fldPalletLocationID) " & _
                                                   "And ([TRANSACTION].fldProductCode = @fldProductCode) " & _
                                               "ORDER BY [TRANSACTION].fldTransactionID DESC", SqlConnection, Nothing)

                With sqcCommand
                    .Parameters.AddWithValue("@fldProductCode", strProductCode)
                    .Parameters.AddWithValue("@fldPalletLocationID", lngLocationID)

                    ' ExecuteReader throws if the connection is not open, and that error ends in
                    ' the Catch below, so the method returns 0.
                    Using sdrReader As SqlClient.SqlDataReader = sqcCommand.ExecuteReader()

                        ' TOP (1) limits the result to one row, so this loop assigns the value at
                        ' most once.
                        While sdrReader.Read = True
                            If sdrReader("fldTransactionID") IsNot DBNull.Value Then
                                lngID = sdrReader("fldTransactionID")
                            End If
                        End While

                        sdrReader.Close()

                    End Using

                End With
            End Using

        Catch ex As Exception
            ' Errors are only logged, so a caller cannot tell a failed query from a product that
            ' has no transactions.
            Log.LogError(ex.ToString)
        End Try

        Return lngID
    End Function
    ''' <summary>
    ''' Sets StockQty to 0 on every transaction for the product at the pallet location ID whose
    ''' stock is above zero, and returns how many rows changed. For example, rows holding 5, 0 and
    ''' -2 leave only the 5 changed and return 1, because the &gt; 0 filter leaves zero and negative
    ''' rows alone.
    ''' </summary>
    Friend Shared Function SetStockQtyZero(ByVal SqlConnection As SqlClient.SqlConnection, ByVal strProductCode As String, ByVal lngLocationID As Long) As Integer
        Dim intRecordsUpdated As Integer
        Try

            Using sqcCommand As SqlClient.SqlCommand = SqlCommandFactory.Create("UPDATE [TRANSACTION] SET StockQty = 0 " & _
                                               "FROM [TRANSACTION] " & _
                                               "INNER JOIN TransactionAdditional ON [TRANSACTION].fldTransactionID = TransactionAdditional.fldTransactionID " & _
                                               "WHERE (TransactionAdditional.fldPalletLocationID = @fldPalletLocationID) " & _
                                                   "And ([TRANSACTION].fldProductCode = @fldProductCode) " & _
                                                   "And ([TRANSACTION].StockQty > 0)", SqlConnection, Nothing)

                With sqcCommand
                    .Parameters.AddWithValue("@fldProductCode", strProductCode)
                    .Parameters.AddWithValue("@fldPalletLocationID", lngLocationID)

                    ' ExecuteNonQuery reports the number of affected rows. If it throws,
                    ' intRecordsUpdated keeps its default of 0.
                    intRecordsUpdated = .ExecuteNonQuery()

                End With
            End Using

        Catch ex As Exception
            Log.LogError("SetStockQtyZero: " & ex.ToString)
        End Try


        Return intRecordsUpdated
    End Function
    ''' <summary>
    ''' Adds up StockQty over unsold transactions (fldTransactionSold = 0) for each pair of location
    ''' description and product code. HAVING then keeps the requested pair after grouping. For
    ''' example, unsold rows of 10 and 4 for "P1" at one location give 14. The method returns 0 when
    ''' no unsold row exists or the query fails.
    ''' </summary>
    Friend Shared Function GetStockLevel(ByVal SqlConnection As SqlClient.SqlConnection, ByVal strLocation As String, ByVal strProductCode As String) As Integer
        Dim intStockLevel As Integer

        Try

            intStockLevel = 0

            ' The location is matched by its description text, not by ID, through the join to
            ' PalletLocation. The Consumed sum is selected but never read below.
            Using sqcCommand As SqlClient.SqlCommand = SqlCommandFactory.Create("SELECT PalletLocation.fldPalletLocationDescription, " & _
       "[TRANSACTION].fldProductCode, SUM([TRANSACTION].StockQty) AS Stock, SUM([TRANSACTION].StockConsumed) AS Consumed " & _
"FROM [TRANSACTION] " & _
"INNER JOIN TransactionAdditional ON [TRANSACTION].fldTransactionID = TransactionAdditional.fldTransactionID " & _
"INNER JOIN PalletLocation ON TransactionAdditional.fldPalletLocationID = PalletLocation.fldPalletLocationID " & _
"WHERE ([TRANSACTION].fldTransactionSold = 0) " & _
"GROUP BY PalletLocation.fldPalletLocationDescription, [TRANSACTION].fldProductCode " & _
"HAVING (PalletLocation.fldPalletLocationDescription = @fldPalletLocationDescription) " & _
    "And ([TRANSACTION].fldProductCode = @fldProductCode)", SqlConnection, Nothing)

                With sqcCommand
                    .Parameters.AddWithValue("@fldPalletLocationDescription", strLocation)
                    .Parameters.AddWithValue("@fldProductCode", strProductCode)

                    Using sdrReader As SqlClient.SqlDataReader = sqcCommand.ExecuteReader()

                        ' Grouping on both filter keys yields at most one row, so the loop sets
                        ' the level once.
                        While sdrReader.Read = True
                            If sdrReader("Stock") IsNot DBNull.Value Then
                                ' The SUM value is converted implicitly to Integer on assignment.
                                intStockLevel = sdrReader("Stock")
                            End If
                        End While

                        sdrReader.Close()

                    End Using

                End With
            End Using


        Catch ex As Exception
            Log.LogError("GetStockLevel: " & ex.ToString)
        End Try

        Return intStockLevel
    End Function
    ''' <summary>
    ''' Returns a transaction ID for a product at a location named by its description. The rows are
    ''' not limited to unsold ones, and blnTraceable is not part of the query. The method returns 0
    ''' if nothing matches or an error is logged.
    ''' </summary>
    Friend Shared Function GetID(ByVal SqlConnection As SqlClient.SqlConnection, ByVal strProductCode As String, ByVal strLocation As String, ByVal blnTraceable As Boolean) As Long
        Dim lngID As Long
        Try

            lngID = 0

            ' The query has no ORDER BY, so when several rows match, the ID kept is from whichever
            ' row the server returns last.
            Using sqcCommand As SqlClient.SqlCommand = SqlCommandFactory.Create("SELECT [TRANSACTION].fldTransactionID, [TRANSACTION].fldProductCode, [TRANSACTION].NonTraceableNote, " & _
                                               "[TRANSACTION].StockQty, [TRANSACTION].StockConsumed, PalletLocation.fldPalletLocationDescription FROM [TRANSACTION] " & _
                                               "INNER JOIN TransactionAdditional ON [TRANSACTION].fldTransactionID = TransactionAdditional.fldTransactionID " & _
                                               "INNER JOIN PalletLocation ON TransactionAdditional.fldPalletLocationID = PalletLocation.fldPalletLocationID " & _
                                               "WHERE (fldProductCode = @fldProductCode) " & _
                                                  "And (fldPalletLocationDescription = @Location)", SqlConnection, Nothing)

                With sqcCommand
                    .Parameters.AddWithValue("@fldProductCode", strProductCode)
                    .Parameters.AddWithValue("@Location", strLocation)

                    Using sdrReader As SqlClient.SqlDataReader = sqcCommand.ExecuteReader()

                        ' Each row read overwrites lngID, so only the final row's ID survives.
                        While sdrReader.Read = True
                            If sdrReader("fldTransactionID") IsNot DBNull.Value Then
                                lngID = sdrReader("fldTransactionID")
                            End If
                        End While

                        sdrReader.Close()

                    End Using

                End With
            End Using


        Catch ex As Exception
            Log.LogError(ex.ToString)
        End Try

        Return lngID
    End Function
    ''' <summary>
    ''' Returns the fldExternalSerial stored for one transaction ID. It returns an empty string when
    ''' the ID is absent, when the column is NULL, or when the query fails.
    ''' </summary>
    Friend Shared Function GetExternalSerial(ByVal SqlConnection As SqlClient.SqlConnection, ByVal lngTransactionID As Long) As String
        Dim strExternal As String
        Try
            ' The empty default also covers the error path, because the Return sits outside the
            ' Try.
            strExternal = ""

            Using sqcCommand As SqlClient.SqlCommand = SqlCommandFactory.Create("SELECT fldExternalSerial FROM [TRANSACTION] WHERE (fldTransactionID = @fldTransactionID)", SqlConnection, Nothing)

                With sqcCommand
                    .Parameters.AddWithValue("@fldTransactionID", lngTransactionID)

                    Using sdrReader As SqlClient.SqlDataReader = sqcCommand.ExecuteReader()

                        While sdrReader.Read = True
                            If sdrReader("fldExternalSerial") IsNot DBNull.Value Then
                                strExternal = sdrReader("fldExternalSerial")
                            End If
                        End While

                        sdrReader.Close()

                    End Using

                End With
            End Using

        Catch ex As Exception
            Log.LogError(ex.ToString)
        End Try

        Return strExternal
    End Function

    ''' <summary>
    ''' Overload that finds a transaction ID by external serial together with product code. If more
    ''' than one row matches, the last one read wins, and the result is 0 when none match.
    ''' </summary>
    Friend Shared Function GetID(ByVal SqlConnection As SqlClient.SqlConnection, ByVal strProductCode As String, ByVal strExternal As String) As Long
        Dim lngID As Long
        Try
            lngID = 0

            Using sqcCommand As SqlClient.SqlCommand = SqlCommandFactory.Create("SELECT fldTransactionID FROM [TRANSACTION] WHERE (fldExternalSerial = @fldExternalSerial) And (fldProductCode = @fldProductCode)", SqlConnection, Nothing)

                With sqcCommand
                    .Parameters.AddWithValue("@fldExternalSerial", strExternal)
                    .Parameters.AddWithValue("@fldProductCode", strProductCode)

                    Using sdrReader As SqlClient.SqlDataReader = sqcCommand.ExecuteReader()

                        While sdrReader.Read = True
                            If sdrReader("fldTransactionID") IsNot DBNull.Value Then
                                lngID = sdrReader("fldTransactionID")
                            End If
                        End While

                        sdrReader.Close()

                    End Using

                End With
            End Using


        Catch ex As Exception
            Log.LogError(ex.ToString)
        End Try

        Return lngID
    End Function

    ''' <summary>
    ''' Creates a transaction for a product, filling every field from that product's master row plus
    ''' fixed defaults. It returns the new ID, or 0 when the product lookup gives no rows or an
    ''' error is logged. Passing 0 for intPieces or decWgt means "use the product's value", and a
    ''' product value of 0 falls back to 1. For example, intPieces = 0 with fldProductPieces = 6
    ''' gives 6, with fldProductPieces = 0 it gives 1, and intPieces = 3 stays 3.
    ''' </summary>
    Friend Shared Function SaveDefault(ByVal SqlConnection As SqlClient.SqlConnection, ByVal strProductCode As String, ByVal strExternalSerial As String, Optional intPieces As Integer = 0, Optional decWgt As Decimal = 0) As Long
        Dim lngID As Long = 0
        Dim strGrade As String = ""
        Dim blnFrozen As Boolean
        Dim strPackage As String = ""
        Dim dtePackDate As Date
        Dim intOffSet As Integer
        Dim dteDateAhead As Date
        Dim intProductPieces As Integer
        Dim decProductWeight As Decimal
        Dim blnFresh As Boolean
        Dim shtOperatorCode As Short
        Dim blnCarton As Boolean
        Dim lngEAN As Long
        Dim lngStatusID As Long
        Dim blnSold As Boolean
        Dim strPC As String = ""
        Dim strSupplier As String = ""
        Dim decTare As Decimal
        Dim decPrice As Decimal
        Dim strCustomer As String = ""
        Dim dtsPrimaryDataContainer As DataSet
        Dim lngBatchID As Long = 0

        Try
            ' The product code selects the default values, and Tables(0) of the returned set is
            ' read as the product rows.
            dtsPrimaryDataContainer = clsPCSProduct.GetDataSet(SqlConnection, strProductCode)

            ' Each product row produces one Insert, and the method returns the ID from the last
            ' one.
            For Each drItem As DataRow In dtsPrimaryDataContainer.Tables(0).Rows

                ' Columns are read without DBNull checks. A NULL in any of them fails the
                ' conversion, and the error is caught and logged.
                strGrade = drItem("fldProductGrade")
                blnFrozen = drItem("fldProductFrozen")
                strPackage = drItem("fldProductPackage")
                dtePackDate = Now
                intOffSet = 0
                ' Because the offset is 0, the expiry date equals the moment of packing.
                dteDateAhead = Now.AddDays(intOffSet)

                ' Once intPieces is set here it is no longer 0, so any later row in the loop
                ' reuses it instead of its own value. The same holds for decWgt below.
                If intPieces = 0 Then
                    If drItem("fldProductPieces") = 0 Then
                        intPieces = 1
                    Else
                        intPieces = drItem("fldProductPieces")
                    End If
                End If
                intProductPieces = intPieces

                If decWgt = 0 Then
                    If drItem("fldProductFixWeight") = 0 Then
                        decWgt = 1
                    Else
                        decWgt = drItem("fldProductFixWeight")
                    End If
                End If
                decProductWeight = decWgt

                ' The fresh flag is stored as the opposite of the product's frozen flag.
                blnFresh = Not blnFrozen
                shtOperatorCode = 0
                blnCarton = True
                lngEAN = drItem("fldProductEANBarcode")
                lngStatusID = 1
                blnSold = False
                ' SystemInformation.ComputerName records the NetBIOS name of the machine running
                ' this code.
                strPC = SystemInformation.ComputerName
                strSupplier = ""
                decTare = 0
                decPrice = drItem("fldProductPrice")
                strCustomer = ""
                lngBatchID = 0

                ' Export is passed as False, and the mark and note are passed as Nothing, so
                ' Insert stores NULL for those two. Batch ID 0 is passed as a value, not NULL. If
                ' Insert throws, the Catch logs the error and the method returns the ID already
                ' held, either 0 or the ID from an earlier row.
                lngID = Insert(SqlConnection, strProductCode, strGrade, blnFresh, strPackage, dtePackDate, intOffSet, dteDateAhead, intProductPieces, decProductWeight, False, shtOperatorCode, blnCarton, lngEAN, lngStatusID, blnSold, strPC, lngBatchID, Nothing, Nothing, strSupplier, decTare, decPrice, strCustomer, strExternalSerial)

            Next


        Catch ex As Exception
            Log.LogError(ex.ToString)
        End Try

        Return lngID

    End Function

#Region "CRUD Functions"

    ''' <summary>
    ''' Inserts new record into table "TRANSACTION".
    ''' </summary>
    ''' <param name="scConnection">SqlConnection object</param>
    ''' <returns>FieldValue for "fldTransactionID", Auto Number PrimaryKey field (class members).</returns>
    ''' <remarks>Throws all exceptions to caller.</remarks>
    Friend Shared Function Insert(ByVal scConnection As SqlClient.SqlConnection, ByVal strfldProductCode As String, ByVal strfldGradeCode As String, _
                           ByVal blnfldTransactionFresh As Boolean, ByVal strfldPackageCode As String, ByVal dtfldTransactionDateTime As Date, _
                           ByVal intfldTransactionExpiryOffset As Integer, ByVal dtfldTransactionExpiryDate As Date, _
                           ByVal intfldTransactionPieces As Integer?, ByVal decfldTransactionNetWeight As Decimal, _
                           ByVal blnfldTransactionExport As Boolean, ByVal shtfldOperatorCode As Short, _
                           ByVal blnfldTransactionCarton As Boolean, ByVal lngfldProductEAN As Long?, _
                           ByVal lngfldTransactionStateID As Long?, ByVal blnfldTransactionSold As Boolean?, _
                           ByVal strfldTransactionPC As String, ByVal lngfldBatchID As Long?, _
                           ByVal blnfldTrasnactionMark As Boolean?, ByVal strfldTrasnactionNote As String, _
                           ByVal strfldTransactionSupplier As String, ByVal decfldTransactionTareWeight As Decimal?, _
                           ByVal decfldTransactionPrice As Decimal?, ByVal strfldTransactionCustomer As String, _
                           ByVal strfldExternalSerial As String) As Long

        Dim lngfldLastAutoNumber As Long

        Try
            ' Every parameter is given an explicit SQL type instead of having its type inferred.
            Using sqcCommand As SqlClient.SqlCommand = SqlCommandFactory.Create("INSERT INTO [TRANSACTION] " & _
                                    "([fldProductCode], [fldGradeCode], [fldTransactionFresh], " & _
                                     "[fldPackageCode], [fldTransactionDateTime], [fldTransactionExpiryOffset], " & _
                                     "[fldTransactionExpiryDate], [fldTransactionPieces], [fldTransactionNetWeight], " & _
                                     "[fldTransactionExport], [fldOperatorCode], [fldTransactionCarton], " & _
                                     "[fldProductEAN], [fldTransactionStateID], [fldTransactionSold], " & _
                                     "[fldTransactionPC], [fldBatchID], [fldTrasnactionMark], " & _
                                     "[fldTrasnactionNote], [fldTransactionSupplier], [fldTransactionTareWeight], " & _
                                     "[fldTransactionPrice], [fldTransactionCustomer], [fldExternalSerial]) " & _
                                    "VALUES (@fldProductCode, @fldGradeCode, @fldTransactionFresh, " & _
                                     "@fldPackageCode, @fldTransactionDateTime, @fldTransactionExpiryOffset, " & _
                                     "@fldTransactionExpiryDate, @fldTransactionPieces, @fldTransactionNetWeight, " & _
                                     "@fldTransactionExport, @fldOperatorCode, @fldTransactionCarton, " & _
                                     "@fldProductEAN, @fldTransactionStateID, @fldTransactionSold, " & _
                                     "@fldTransactionPC, @fldBatchID, @fldTrasnactionMark, " & _
                                     "@fldTrasnactionNote, @fldTransactionSupplier, @fldTransactionTareWeight, " & _
                                     "@fldTransactionPrice, @fldTransactionCustomer, @fldExternalSerial)", scConnection, Nothing)
                With sqcCommand
                    ' The non-nullable arguments are sent as they are, with no Nothing-to-DBNull
                    ' mapping like the one used for the nullable ones below.
                    .Parameters.Add("@fldProductCode", SqlDbType.NVarChar).Value = strfldProductCode
                    .Parameters.Add("@fldGradeCode", SqlDbType.NVarChar).Value = strfldGradeCode
                    .Parameters.Add("@fldTransactionFresh", SqlDbType.Bit).Value = blnfldTransactionFresh
                    .Parameters.Add("@fldPackageCode", SqlDbType.NVarChar).Value = strfldPackageCode
                    .Parameters.Add("@fldTransactionDateTime", SqlDbType.DateTime).Value = dtfldTransactionDateTime
                    .Parameters.Add("@fldTransactionExpiryOffset", SqlDbType.Int).Value = intfldTransactionExpiryOffset
                    .Parameters.Add("@fldTransactionExpiryDate", SqlDbType.DateTime).Value = dtfldTransactionExpiryDate

                    ' ADO.NET sends SQL NULL only for DBNull.Value, so each Nullable or String
                    ' argument that is Nothing is converted to DBNull.Value explicitly.
                    If intfldTransactionPieces Is Nothing Then
                        .Parameters.Add("@fldTransactionPieces", SqlDbType.Int).Value = System.DBNull.Value
                    Else
                        .Parameters.Add("@fldTransactionPieces", SqlDbType.Int).Value = intfldTransactionPieces
                    End If

                    ' The weight is sent as Money, which keeps four decimal places. SQL Server
                    ' rounds any extra digits.
                    .Parameters.Add("@fldTransactionNetWeight", SqlDbType.Money).Value = decfldTransactionNetWeight
                    .Parameters.Add("@fldTransactionExport", SqlDbType.Bit).Value = blnfldTransactionExport
                    .Parameters.Add("@fldOperatorCode", SqlDbType.SmallInt).Value = shtfldOperatorCode
                    .Parameters.Add("@fldTransactionCarton", SqlDbType.Bit).Value = blnfldTransactionCarton

                    If lngfldProductEAN Is Nothing Then
                        .Parameters.Add("@fldProductEAN", SqlDbType.BigInt).Value = System.DBNull.Value
                    Else
                        .Parameters.Add("@fldProductEAN", SqlDbType.BigInt).Value = lngfldProductEAN
                    End If

                    If lngfldTransactionStateID Is Nothing Then
                        .Parameters.Add("@fldTransactionStateID", SqlDbType.BigInt).Value = System.DBNull.Value
                    Else
                        .Parameters.Add("@fldTransactionStateID", SqlDbType.BigInt).Value = lngfldTransactionStateID
                    End If

                    If blnfldTransactionSold Is Nothing Then
                        .Parameters.Add("@fldTransactionSold", SqlDbType.Bit).Value = System.DBNull.Value
                    Else
                        .Parameters.Add("@fldTransactionSold", SqlDbType.Bit).Value = blnfldTransactionSold
                    End If

                    If strfldTransactionPC Is Nothing Then
                        .Parameters.Add("@fldTransactionPC", SqlDbType.NVarChar).Value = System.DBNull.Value
                    Else
                        .Parameters.Add("@fldTransactionPC", SqlDbType.NVarChar).Value = strfldTransactionPC
                    End If

                    If lngfldBatchID Is Nothing Then
                        .Parameters.Add("@fldBatchID", SqlDbType.BigInt).Value = System.DBNull.Value
                    Else
                        .Parameters.Add("@fldBatchID", SqlDbType.BigInt).Value = lngfldBatchID
                    End If

                    If blnfldTrasnactionMark Is Nothing Then
                        .Parameters.Add("@fldTrasnactionMark", SqlDbType.Bit).Value = System.DBNull.Value
                    Else
                        .Parameters.Add("@fldTrasnactionMark", SqlDbType.Bit).Value = blnfldTrasnactionMark
                    End If

                    If strfldTrasnactionNote Is Nothing Then
                        .Parameters.Add("@fldTrasnactionNote", SqlDbType.NVarChar).Value = System.DBNull.Value
                    Else
                        .Parameters.Add("@fldTrasnactionNote", SqlDbType.NVarChar).Value = strfldTrasnactionNote
                    End If

                    If strfldTransactionSupplier Is Nothing Then
                        .Parameters.Add("@fldTransactionSupplier", SqlDbType.NVarChar).Value = System.DBNull.Value
                    Else
                        .Parameters.Add("@fldTransactionSupplier", SqlDbType.NVarChar).Value = strfldTransactionSupplier
                    End If

                    If decfldTransactionTareWeight Is Nothing Then
                        .Parameters.Add("@fldTransactionTareWeight", SqlDbType.Money).Value = System.DBNull.Value
                    Else
                        .Parameters.Add("@fldTransactionTareWeight", SqlDbType.Money).Value = decfldTransactionTareWeight
                    End If

                    If decfldTransactionPrice Is Nothing Then
                        .Parameters.Add("@fldTransactionPrice", SqlDbType.Money).Value = System.DBNull.Value
                    Else
                        .Parameters.Add("@fldTransactionPrice", SqlDbType.Money).Value = decfldTransactionPrice
                    End If

                    If strfldTransactionCustomer Is Nothing Then
                        .Parameters.Add("@fldTransactionCustomer", SqlDbType.NVarChar).Value = System.DBNull.Value
                    Else
                        .Parameters.Add("@fldTransactionCustomer", SqlDbType.NVarChar).Value = strfldTransactionCustomer
                    End If

                    If strfldExternalSerial Is Nothing Then
                        .Parameters.Add("@fldExternalSerial", SqlDbType.NVarChar).Value = System.DBNull.Value
                    Else
                        .Parameters.Add("@fldExternalSerial", SqlDbType.NVarChar).Value = strfldExternalSerial
                    End If

                    ' The insert runs first, and the identity read below must come after it on the
                    ' same connection.
                    .ExecuteNonQuery()
                End With
            End Using

            ' @@Identity gives the last identity value created in this connection's session on any
            ' table, including one created by a trigger. Running it on a separate connection, or
            ' after another insert, returns a different number.
            Using sccCommand As SqlClient.SqlCommand = SqlCommandFactory.Create("SELECT @@Identity", scConnection, Nothing)
                ' ExecuteScalar returns a numeric value that is converted implicitly to Long.
                lngfldLastAutoNumber = sccCommand.ExecuteScalar()
            End Using

        Catch ex As Exception
            ' Wraps every failure, including the identity read, and keeps the cause as
            ' InnerException.
            Throw New ApplicationException("clsPCSTRANSACTION.Insert: Error inserting record to table ""TRANSACTION"": " & ex.Message, ex)
        End Try

        Return lngfldLastAutoNumber
    End Function

    ''' <summary>
    ''' Updates existing record in table "TRANSACTION".
    ''' </summary>
    ''' <param name="scConnection">SqlConnection object</param>
    ''' <param name="aspParams">SqlParameters with DataTypes, SourceColumns and Values</param>
    ''' <remarks>Throws all exceptions to caller.</remarks>
    Friend Shared Sub Update(ByVal scConnection As SqlClient.SqlConnection, ByVal lngfldTransactionID As Long, ParamArray aspParams() As SqlClient.SqlParameter)
        ' Builds the SET clause from the parameter names. Each "@fldX" becomes "[fldX] = @fldX",
        ' so a parameter name must match a column name exactly. For example, @StockQty and
        ' @fldTransactionSold produce "SET [StockQty] = @StockQty, [fldTransactionSold] =
        ' @fldTransactionSold WHERE [fldTransactionID] = @fldTransactionID". With no parameters
        ' the SET clause is empty, the server rejects the statement, and the error is wrapped
        ' below.
        Dim strSetClauseParts As New List(Of String)

        Try
            For Each spSqlParameter As SqlClient.SqlParameter In aspParams
                'Validation
                If Not spSqlParameter.ParameterName.StartsWith("@") Then
                    ' This throw is inside the Try, so the caller receives it wrapped by the Catch
                    ' at the end of the method.
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spSqlParameter.ParameterName)
                End If

                ' The square brackets quote the column name, and TrimStart removes every leading
                ' '@', not only the first.
                strSetClauseParts.Add("[" & spSqlParameter.ParameterName.TrimStart("@"c) & "] = " & spSqlParameter.ParameterName)
            Next

            Using sqcCommand As SqlClient.SqlCommand = SqlCommandFactory.Create("UPDATE [TRANSACTION] " & _
                                                                                "SET " & String.Join(", ", strSetClauseParts.ToArray) & " " & _
                                                                                "WHERE [fldTransactionID] = @fldTransactionID", scConnection, Nothing)
                With sqcCommand
                    .Parameters.Add("@fldTransactionID", SqlDbType.BigInt).Value = lngfldTransactionID
                    ' AddRange attaches the caller's own SqlParameter objects to this command.
                    ' ADO.NET will not add an attached parameter to another command's collection,
                    ' so callers need new instances for each call.
                    .Parameters.AddRange(aspParams)

                    ' An ID that matches no row updates nothing and raises no error, because the
                    ' row count is not checked.
                    .ExecuteNonQuery()
                End With
            End Using
        Catch ex As Exception
            Throw New ApplicationException("clsPCSTRANSACTION.Update: Error updating record in table ""TRANSACTION"": " & ex.Message, ex)
        End Try
    End Sub

#End Region

#End Region


End Class
End Namespace
