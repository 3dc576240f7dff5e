' Reads and writes rows of the ProductAdditional table. The single-value lookup, the unfiltered
' read, Update and Insert run on a connection the caller owns, while GetDataSetLike opens and
' closes its own connection from a connection string. GetDataSetLike and Update turn
' caller-supplied SqlParameter objects into SQL by stripping the "@" from each parameter name to
' get the column name, so parameter names must match column names exactly. Insert generates the
' row's GUID key itself and returns it, and that key is the value Update matches on. Every method
' rethrows failures as an ApplicationException whose message names the class and the table.
Imports System.Data.SqlClient
Imports System.Data

Namespace PlantControlSystem

    Public Class clsPCSProductAdditional

        ''' <summary>
        ''' Returns the avg weight of the product
        ''' </summary>
        ''' <param name="sqlConn">SQL Connection object</param>
        ''' <param name="strProductCode"> Contains the product_code</param>
        Friend Shared Function GetProductAvgWeight(sqlConn As SqlConnection, strProductCode As String) As Decimal
            Dim strSQL As String
            Dim dcmAveWeight As Decimal = 0

            ' The lookup is by product code alone. If several rows share a code, ExecuteScalar
            ' takes the first column of whichever row the server returns first, since there is no
            ' ORDER BY.
            strSQL = "SELECT ProductAveWeight FROM ProductAdditional WHERE (ProductCode = @ProductCode)"

            Try

                Using cmd As SqlCommand = SqlCommandFactory.Create(strSQL, sqlConn, Nothing)
                    cmd.Parameters.Add(New SqlParameter("@ProductCode", strProductCode))
                    ' ExecuteScalar returns Nothing when no row matches and DBNull when the column
                    ' is null. Both are passed to clsGeneralMethods.ParseDecimal together with the
                    ' values -1 and 0, and its result is what this method returns. ExecuteScalar
                    ' needs sqlConn to be open already.
                    dcmAveWeight = clsGeneralMethods.ParseDecimal(cmd.ExecuteScalar, -1, 0)
                End Using
            Catch ex As Exception
                Throw New ApplicationException("clsPCSProductAdditional.GetProductAvgWeight: Error retrieving data from table ""ProductAdditional"": " & ex.Message, ex)
            End Try

            Return dcmAveWeight

        End Function

        ''' <summary>
        ''' Builds a filtered SELECT over ProductAdditional from any number of SqlParameter objects,
        ''' each naming a column through its parameter name. It runs the query on a connection it
        ''' opens itself from strPCSConnectionString and closes before returning.
        ''' </summary>
        Friend Shared Function GetDataSetLike(ByVal strPCSConnectionString As String, ByVal ParamArray aspParams As SqlParameter()) As DataSet

            Try

                Dim strSQL As String
                ' Holds one predicate per parameter. They are joined with AND, so a row must
                ' satisfy every filter to be returned.
                Dim alParamList As New List(Of String)

                strSQL = "SELECT [ProductAdditionalID], " &
                         "[ProductLogDateTime], " &
                         "[ProductCode], " &
                         "[FreightCost], " &
                         "[ProductCoOLPercentage], " &
                         "[ProductCoOLDescription], " &
                         "[ProductCoOLLogo], " &
                         "[ProductAdditionalLabelName1], " &
                         "[ProductAdditionalLabelName2], " &
                         "[ProductCreated], " &
                         "[VehicleID], " &
                         "[ProductWastePercentage], " &
                         "[ProductPurchaseGLCode], " &
                         "[ProductPurchaseWB], " &
                         "[ProductEnableSelection], " &
                         "[ProductOrderType], " &
                         "[ProductTraceble], " &
                         "[ProductPackagingPod], " &
                         "[ProductPackagingTray], " &
                         "[ProductPackagingFilm] " &
                         "FROM [ProductAdditional]"

                Dim aspLikeParams() As SqlParameter = aspParams

                For Each asp As SqlParameter In aspLikeParams

                    ' A name without a leading '@' is rejected before any SQL is built. Because
                    ' this throw is inside the Try, callers receive it wrapped in the outer
                    ' ApplicationException.
                    If Not asp.ParameterName.StartsWith("@") Then
                        Throw New ApplicationException("" & _
                            "Parameter name missing leading '@'. Parameter: " & asp.ParameterName)
                    Else
                        ' String values are compared with LIKE, so the caller controls partial
                        ' matching through wildcards in the value; for example, @ProductCode =
                        ' "AB%" matches every code starting with AB. Values of any other type are
                        ' compared with equality.
                        If TypeOf asp.Value Is String Then
                            ' Trim strips '@' from both ends of the name, so @ProductCode becomes
                            ' the column [ProductCode].
                            alParamList.Add("[" & asp.ParameterName.Trim(New Char() {"@"}) & "] LIKE " & asp.ParameterName)
                        Else
                            alParamList.Add("[" & asp.ParameterName.Trim(New Char() {"@"}) & "] = " & asp.ParameterName)
                        End If

                    End If

                Next

                ' WHERE Clause
                If alParamList.Count() > 0 Then
                    ' Example: the parameters @ProductCode = "AB%" and @VehicleID = 3 append WHERE
                    ' [ProductCode] LIKE @ProductCode AND [VehicleID] = @VehicleID. With no
                    ' parameters, no WHERE is appended and every row is returned.
                    strSQL = strSQL & " WHERE " + Join(alParamList.ToArray(), " AND ")
                End If

                Using scPCSConn As New SqlConnection(strPCSConnectionString)

                    scPCSConn.Open()

                    Using cmd As SqlCommand = SqlCommandFactory.Create(strSQL, scPCSConn, Nothing)
                        ' The same SqlParameter objects supply the values for the placeholders
                        ' built above. They become members of this command's parameter collection,
                        ' and ADO.NET allows a SqlParameter to belong to only one collection at a
                        ' time.
                        cmd.Parameters.AddRange(aspParams) 'add params
                        Using adapter As New SqlDataAdapter(cmd)
                            GetDataSetLike = New DataSet()
                            ' The result is a new DataSet holding one table named
                            ' ProductAdditional. Its columns are those of GetDataSet without
                            ' ProductDefaultLocationID.
                            adapter.Fill(GetDataSetLike, "ProductAdditional")
                        End Using
                    End Using
                    ' Close runs only on success. When an exception is thrown, the Using block
                    ' still disposes, and so closes, the connection.
                    scPCSConn.Close()
                End Using
            Catch ex As Exception
                Throw New ApplicationException("clsPCSProductAdditional.GetDataSet: Error retrieving data from table ""ProductAdditional"": " & ex.Message, ex)
            End Try

        End Function

        ' ADO NET Helper Method
        Friend Shared Function GetDataSet(ByVal scConnection As SqlConnection) As DataSet

            Try

                ' Reads every ProductAdditional row with no filter, including
                ' ProductDefaultLocationID, over the caller's connection.
                Using cmd As SqlCommand = SqlCommandFactory.Create("SELECT [ProductAdditionalID], " &
                         "[ProductLogDateTime], " &
                         "[ProductCode], " &
                         "[FreightCost], " &
                         "[ProductCoOLPercentage], " &
                         "[ProductCoOLDescription], " &
                         "[ProductCoOLLogo], " &
                         "[ProductAdditionalLabelName1], " &
                         "[ProductAdditionalLabelName2], " &
                         "[ProductCreated], " &
                         "[VehicleID], " &
                         "[ProductWastePercentage], " &
                         "[ProductPurchaseGLCode], " &
                         "[ProductPurchaseWB], " &
                         "[ProductEnableSelection], " &
                         "[ProductOrderType], " &
                         "[ProductTraceble], " &
                         "[ProductPackagingPod], " &
                         "[ProductPackagingTray], " &
                         "[ProductPackagingFilm], " &
                         "ProductDefaultLocationID " &
                         "FROM [ProductAdditional]", scConnection, Nothing)
                    Using adapter As New SqlDataAdapter(cmd)
                        GetDataSet = New DataSet()
                        ' Fill opens scConnection itself if it is closed and closes it again
                        ' afterwards, but it leaves an already open connection open.
                        adapter.Fill(GetDataSet, "ProductAdditional")
                    End Using
                End Using
            Catch ex As Exception
                Throw New ApplicationException("clsPCSProductAdditional.GetDataSet: Error retrieving data from table ""ProductAdditional"": " & ex.Message, ex)
            End Try
        End Function

        ' ADO NET Helper Method
        Friend Shared Sub Update(ByVal scConnection As SqlConnection, ByVal guidProductAdditionalID As System.Guid, ByVal ParamArray aspParams As SqlParameter())

            ' Collects one "[Column] = @Column" assignment per parameter for the SET list.
            Dim alParamList As New List(Of String)

            Try

                For Each asp As SqlParameter In aspParams

                    If Not asp.ParameterName.StartsWith("@") Then
                        Throw New ApplicationException("" & _
                            "Parameter name missing leading '@'. Parameter: " & asp.ParameterName)
                    Else
                        ' TrimStart removes only leading '@' characters. The parameter name minus
                        ' '@' must therefore be the exact ProductAdditional column to set, and the
                        ' parameter's value becomes the new value.
                        alParamList.Add("[" & asp.ParameterName.TrimStart(New Char() {"@"}) & "] = " & asp.ParameterName)
                    End If

                Next

                ' Example: Update(conn, id, New SqlParameter("@FreightCost", 2.5D)) builds UPDATE
                ' [ProductAdditional] SET [FreightCost] = @FreightCost WHERE [ProductAdditionalID]
                ' = @ProductAdditionalID. With no parameters the SET list is empty, so the server
                ' rejects the statement and the error arrives wrapped in an ApplicationException.
                Using cmd As SqlCommand = SqlCommandFactory.Create( _
                    "UPDATE [ProductAdditional] SET " & String.Join(", ", alParamList.ToArray()) & " WHERE [ProductAdditionalID] = @ProductAdditionalID", scConnection, Nothing)

                    ' The row key is added here as its own typed parameter, so callers must not
                    ' also pass a parameter named @ProductAdditionalID; the duplicate name makes
                    ' the statement fail. Only the row with a matching key changes, and an unknown
                    ' key changes nothing without raising an error.
                    cmd.Parameters.Add("@ProductAdditionalID", SqlDbType.UniqueIdentifier).Value = guidProductAdditionalID

                    cmd.Parameters.AddRange(aspParams)
                    ' ExecuteNonQuery needs scConnection to be open. The affected-row count it
                    ' returns is ignored.
                    cmd.ExecuteNonQuery()
                End Using
            Catch ex As Exception
                Throw New ApplicationException("clsPCSProductAdditional.Update: Error updating record in table ""ProductAdditional"": " & ex.Message, ex)
            End Try
        End Sub

        ' ADO NET Helper Method
        Friend Shared Function Insert( _
            ByVal scConnection As SqlConnection, _
            ByVal dtProductLogDateTime As System.Nullable(Of DateTime), _
            ByVal strProductCode As String, _
            ByVal decFreightCost As System.Nullable(Of Decimal), _
            ByVal intProductCoOLPercentage As System.Nullable(Of Int32), _
            ByVal strProductCoOLDescription As String, _
            ByVal blnProductCoOLLogo As System.Nullable(Of Boolean), _
            ByVal strProductAdditionalLabelName1 As String, _
            ByVal strProductAdditionalLabelName2 As String, _
            ByVal dtProductCreated As System.Nullable(Of DateTime), _
            ByVal decVehicleID As System.Nullable(Of Decimal), _
            ByVal decProductWastePercentage As System.Nullable(Of Decimal), _
            ByVal strProductPurchaseGLCode As String, _
            ByVal blnProductPurchaseWB As System.Nullable(Of Boolean), _
            ByVal blnProductEnableSelection As System.Nullable(Of Boolean), _
            ByVal strProductOrderType As String, _
            ByVal blnProductTraceble As System.Nullable(Of Boolean), _
            ByVal blnProductPackagingPod As System.Nullable(Of Boolean), _
            ByVal blnProductPackagingTray As System.Nullable(Of Boolean), _
            ByVal blnProductPackagingFilm As System.Nullable(Of Boolean), _
            ByVal intProductDefaultLocationID As System.Nullable(Of Int32) _
            ) As Guid

            Try

                ' Every column, including the key, is listed explicitly. Arguments passed as
                ' Nothing are therefore stored as NULL rather than taking any column default.
                Dim strSQL As String = "INSERT INTO " & _
                "[ProductAdditional] " & _
                "([ProductAdditionalID], " & _
                "[ProductLogDateTime], " & _
                "[ProductCode], " & _
                "[FreightCost], " & _
                "[ProductCoOLPercentage], " & _
                "[ProductCoOLDescription], " & _
                "[ProductCoOLLogo], " & _
                "[ProductAdditionalLabelName1], " & _
                "[ProductAdditionalLabelName2], " & _
                "[ProductCreated], " & _
                "[VehicleID], " & _
                "[ProductWastePercentage], " & _
                "[ProductPurchaseGLCode], " & _
                "[ProductPurchaseWB], " & _
                "[ProductEnableSelection], " & _
                "[ProductOrderType], " & _
                "[ProductTraceble], " & _
                "[ProductPackagingPod], " & _
                "[ProductPackagingTray], " & _
                "[ProductPackagingFilm], " & _
                "[ProductDefaultLocationID]) " & _
                "VALUES " & _
                "(@ProductAdditionalID, " & _
                "@ProductLogDateTime, " & _
                "@ProductCode, " & _
                "@FreightCost, " & _
                "@ProductCoOLPercentage, " & _
                "@ProductCoOLDescription, " & _
                "@ProductCoOLLogo, " & _
                "@ProductAdditionalLabelName1, " & _
                "@ProductAdditionalLabelName2, " & _
                "@ProductCreated, " & _
                "@VehicleID, " & _
                "@ProductWastePercentage, " & _
                "@ProductPurchaseGLCode, " & _
                "@ProductPurchaseWB, " & _
                "@ProductEnableSelection, " & _
                "@ProductOrderType, " & _
                "@ProductTraceble, " & _
                "@ProductPackagingPod, " & _
                "@ProductPackagingTray, " & _
                "@ProductPackagingFilm, " & _
                "@ProductDefaultLocationID)"

                ' The GUID key is generated before the insert and assigned to the function result,
                ' so the caller receives exactly the key that was written. If the insert fails,
                ' the exception is raised instead of a value being returned.
                Insert = System.Guid.NewGuid()

                Using cmd As SqlCommand = SqlCommandFactory.Create(strSQL, scConnection, Nothing)
                    cmd.Parameters.Add("@ProductAdditionalID", SqlDbType.UniqueIdentifier).Value = Insert
                    ' Each optional argument follows the same pattern. Nothing becomes
                    ' DBNull.Value, which is stored as NULL; otherwise the value is sent with the
                    ' SqlDbType chosen here. For example, decFreightCost = 4.75 is sent as Decimal
                    ' 4.75.
                    If dtProductLogDateTime Is Nothing Then
                        cmd.Parameters.Add("@ProductLogDateTime", SqlDbType.DateTime).Value = DBNull.Value
                    Else
                        cmd.Parameters.Add("@ProductLogDateTime", SqlDbType.DateTime).Value = dtProductLogDateTime
                    End If
                    ' Only Nothing is written as NULL for the NVarChar columns; an empty string is
                    ' stored as an empty string. No Size is set, so each string parameter's length
                    ' comes from its value.
                    If strProductCode Is Nothing Then
                        cmd.Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value = DBNull.Value
                    Else
                        cmd.Parameters.Add("@ProductCode", SqlDbType.NVarChar).Value = strProductCode
                    End If
                    If decFreightCost Is Nothing Then
                        cmd.Parameters.Add("@FreightCost", SqlDbType.Decimal).Value = DBNull.Value
                    Else
                        cmd.Parameters.Add("@FreightCost", SqlDbType.Decimal).Value = decFreightCost
                    End If
                    If intProductCoOLPercentage Is Nothing Then
                        cmd.Parameters.Add("@ProductCoOLPercentage", SqlDbType.Int).Value = DBNull.Value
                    Else
                        cmd.Parameters.Add("@ProductCoOLPercentage", SqlDbType.Int).Value = intProductCoOLPercentage
                    End If
                    If strProductCoOLDescription Is Nothing Then
                        cmd.Parameters.Add("@ProductCoOLDescription", SqlDbType.NVarChar).Value = DBNull.Value
                    Else
                        cmd.Parameters.Add("@ProductCoOLDescription", SqlDbType.NVarChar).Value = strProductCoOLDescription
                    End If
                    If blnProductCoOLLogo Is Nothing Then
                        cmd.Parameters.Add("@ProductCoOLLogo", SqlDbType.Bit).Value = DBNull.Value
                    Else
                        cmd.Parameters.Add("@ProductCoOLLogo", SqlDbType.Bit).Value = blnProductCoOLLogo
                    End If
                    If strProductAdditionalLabelName1 Is Nothing Then
                        cmd.Parameters.Add("@ProductAdditionalLabelName1", SqlDbType.NVarChar).Value = DBNull.Value
                    Else
                        cmd.Parameters.Add("@ProductAdditionalLabelName1", SqlDbType.NVarChar).Value = strProductAdditionalLabelName1
                    End If
                    If strProductAdditionalLabelName2 Is Nothing Then
                        cmd.Parameters.Add("@ProductAdditionalLabelName2", SqlDbType.NVarChar).Value = DBNull.Value
                    Else
                        cmd.Parameters.Add("@ProductAdditionalLabelName2", SqlDbType.NVarChar).Value = strProductAdditionalLabelName2
                    End If
                    If dtProductCreated Is Nothing Then
                        cmd.Parameters.Add("@ProductCreated", SqlDbType.DateTime).Value = DBNull.Value
                    Else
                        cmd.Parameters.Add("@ProductCreated", SqlDbType.DateTime).Value = dtProductCreated
                    End If
                    ' VehicleID is sent as Decimal rather than Int, matching its Nullable(Of
                    ' Decimal) argument.
                    If decVehicleID Is Nothing Then
                        cmd.Parameters.Add("@VehicleID", SqlDbType.Decimal).Value = DBNull.Value
                    Else
                        cmd.Parameters.Add("@VehicleID", SqlDbType.Decimal).Value = decVehicleID
                    End If
                    If decProductWastePercentage Is Nothing Then
                        cmd.Parameters.Add("@ProductWastePercentage", SqlDbType.Decimal).Value = DBNull.Value
                    Else
                        cmd.Parameters.Add("@ProductWastePercentage", SqlDbType.Decimal).Value = decProductWastePercentage
                    End If
                    If strProductPurchaseGLCode Is Nothing Then
                        cmd.Parameters.Add("@ProductPurchaseGLCode", SqlDbType.NVarChar).Value = DBNull.Value
                    Else
                        cmd.Parameters.Add("@ProductPurchaseGLCode", SqlDbType.NVarChar).Value = strProductPurchaseGLCode
                    End If
                    If blnProductPurchaseWB Is Nothing Then
                        cmd.Parameters.Add("@ProductPurchaseWB", SqlDbType.Bit).Value = DBNull.Value
                    Else
                        cmd.Parameters.Add("@ProductPurchaseWB", SqlDbType.Bit).Value = blnProductPurchaseWB
                    End If
                    If blnProductEnableSelection Is Nothing Then
                        cmd.Parameters.Add("@ProductEnableSelection", SqlDbType.Bit).Value = DBNull.Value
                    Else
                        cmd.Parameters.Add("@ProductEnableSelection", SqlDbType.Bit).Value = blnProductEnableSelection
                    End If
                    If strProductOrderType Is Nothing Then
                        cmd.Parameters.Add("@ProductOrderType", SqlDbType.NVarChar).Value = DBNull.Value
                    Else
                        cmd.Parameters.Add("@ProductOrderType", SqlDbType.NVarChar).Value = strProductOrderType
                    End If
                    If blnProductTraceble Is Nothing Then
                        cmd.Parameters.Add("@ProductTraceble", SqlDbType.Bit).Value = DBNull.Value
                    Else
                        cmd.Parameters.Add("@ProductTraceble", SqlDbType.Bit).Value = blnProductTraceble
                    End If
                    If blnProductPackagingPod Is Nothing Then
                        cmd.Parameters.Add("@ProductPackagingPod", SqlDbType.Bit).Value = DBNull.Value
                    Else
                        cmd.Parameters.Add("@ProductPackagingPod", SqlDbType.Bit).Value = blnProductPackagingPod
                    End If
                    If blnProductPackagingTray Is Nothing Then
                        cmd.Parameters.Add("@ProductPackagingTray", SqlDbType.Bit).Value = DBNull.Value
                    Else
                        cmd.Parameters.Add("@ProductPackagingTray", SqlDbType.Bit).Value = blnProductPackagingTray
                    End If
                    If blnProductPackagingFilm Is Nothing Then
                        cmd.Parameters.Add("@ProductPackagingFilm", SqlDbType.Bit).Value = DBNull.Value
                    Else
                        cmd.Parameters.Add("@ProductPackagingFilm", SqlDbType.Bit).Value = blnProductPackagingFilm
                    End If
                    If intProductDefaultLocationID Is Nothing Then
                        cmd.Parameters.Add("@ProductDefaultLocationID", SqlDbType.Int).Value = DBNull.Value
                    Else
                        cmd.Parameters.Add("@ProductDefaultLocationID", SqlDbType.Int).Value = intProductDefaultLocationID
                    End If

                    ' Inserts exactly one row per call and needs scConnection to be open.
                    cmd.ExecuteNonQuery()
                End Using
            Catch ex As Exception
                ' The original exception is kept as the inner exception, so the SQL Server error
                ' details stay available to the caller.
                Throw New ApplicationException("clsPCSProductAdditional.Insert: Error inserting record to table ""ProductAdditional"": " & ex.Message, ex)
            End Try
        End Function

    End Class

End Namespace
