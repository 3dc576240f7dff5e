' Writes invoice line rows to DR_INVLINES. Insert binds 15 values, each of which may be missing
' and is then stored as NULL. It runs the INSERT and then SELECT @@Identity on the caller's
' connection and transaction, and returns the generated identity as an Integer. Errors are wrapped
' in an ApplicationException naming the method and table, except ThreadAbortException, which
' passes through as is.
Imports System.Data.SqlClient

Namespace SMSWinForm
    Public Class clsSMSDR_INVLINES

        ''' <summary>
        ''' Every value is taken as given: LINETOTAL_TAX and LINETOTAL_INCTAX are not worked out
        ''' from QUANTITY, UNITPRICE or TAXRATE. For example, QUANTITY 3 with UNITPRICE 10 and
        ''' LINETOTAL_INCTAX 0 is stored unchanged, so the caller keeps these figures consistent.
        ''' </summary>
        Friend Shared Function Insert(ByVal scConnection As SqlClient.SqlConnection, ByVal stTransaction As SqlClient.SqlTransaction, ByVal intACCNO As System.Nullable(Of Integer), ByVal strINVNO As System.String, ByVal intHDR_SEQNO As System.Nullable(Of Integer), ByVal strSTOCKCODE As System.String, ByVal strDESCRIPTION As System.String, ByVal dblQUANTITY As System.Nullable(Of Double), ByVal dblUNITPRICE As System.Nullable(Of Double), ByVal dblUNITPRICE_INCTAX As System.Nullable(Of Double), ByVal intBRANCHNO As System.Nullable(Of Integer), ByVal dblTAXRATE As System.Nullable(Of Double), ByVal dblLINETOTAL_TAX As System.Nullable(Of Double), ByVal dblLINETOTAL_INCTAX As System.Nullable(Of Double), ByVal dtTRANSDATE As System.Nullable(Of Date), ByVal intX_VALTATIA_HDR_ID As System.Nullable(Of Integer), ByVal intX_VALTATIA_LINE_ID As System.Nullable(Of Integer)) As Integer
            ' stTransaction goes on both commands; when a transaction is pending on scConnection
            ' it must be that transaction, because SqlCommand will not execute on such a
            ' connection without it.
            Try
                ' ---------------------
                ' INSERT record SQL
                ' ---------------------
                Using sqlCmd As SqlCommand = SqlCommandFactory.Create(
                        "INSERT INTO [DR_INVLINES] ([ACCNO], [INVNO], [HDR_SEQNO], [STOCKCODE], [DESCRIPTION], [QUANTITY], [UNITPRICE], [UNITPRICE_INCTAX], [BRANCHNO], [TAXRATE], [LINETOTAL_TAX], [LINETOTAL_INCTAX], [TRANSDATE], [X_VALTATIA_HDR_ID], [X_VALTATIA_LINE_ID]" &
                        ") VALUES (@ACCNO, @INVNO, @HDR_SEQNO, @STOCKCODE, @DESCRIPTION, @QUANTITY, @UNITPRICE, @UNITPRICE_INCTAX, @BRANCHNO, @TAXRATE, @LINETOTAL_TAX, @LINETOTAL_INCTAX, @TRANSDATE, @X_VALTATIA_HDR_ID, @X_VALTATIA_LINE_ID" &
                        ")", scConnection, stTransaction)
                    ' Add parameters
                    If Not intACCNO.HasValue Then
                        ' A Nullable without a value is bound as DBNull.Value, because a parameter
                        ' left at Nothing counts as not supplied and the INSERT fails; DBNull
                        ' stores SQL NULL.
                        sqlCmd.Parameters.Add("@ACCNO", SqlDbType.Int).Value = DBNull.Value
                    Else
                        sqlCmd.Parameters.Add("@ACCNO", SqlDbType.Int).Value = intACCNO
                    End If
                    If strINVNO Is Nothing Then
                        ' Only Nothing maps to NULL; a zero-length string is stored as it is, and
                        ' with no size set the NVarChar length comes from the value.
                        sqlCmd.Parameters.Add("@INVNO", SqlDbType.NVarChar).Value = DBNull.Value
                    Else
                        sqlCmd.Parameters.Add("@INVNO", SqlDbType.NVarChar).Value = strINVNO
                    End If
                    If Not intHDR_SEQNO.HasValue Then
                        ' HDR_SEQNO is written as passed, or as NULL when missing; this method
                        ' does not look up or check any header row.
                        sqlCmd.Parameters.Add("@HDR_SEQNO", SqlDbType.Int).Value = DBNull.Value
                    Else
                        sqlCmd.Parameters.Add("@HDR_SEQNO", SqlDbType.Int).Value = intHDR_SEQNO
                    End If
                    If strSTOCKCODE Is Nothing Then
                        sqlCmd.Parameters.Add("@STOCKCODE", SqlDbType.NVarChar).Value = DBNull.Value
                    Else
                        sqlCmd.Parameters.Add("@STOCKCODE", SqlDbType.NVarChar).Value = strSTOCKCODE
                    End If
                    If strDESCRIPTION Is Nothing Then
                        sqlCmd.Parameters.Add("@DESCRIPTION", SqlDbType.NVarChar).Value = DBNull.Value
                    Else
                        sqlCmd.Parameters.Add("@DESCRIPTION", SqlDbType.NVarChar).Value = strDESCRIPTION
                    End If
                    If Not dblQUANTITY.HasValue Then
                        ' Double values map to SQL float, so fractional quantities and prices keep
                        ' full Double precision in the row.
                        sqlCmd.Parameters.Add("@QUANTITY", SqlDbType.Float).Value = DBNull.Value
                    Else
                        sqlCmd.Parameters.Add("@QUANTITY", SqlDbType.Float).Value = dblQUANTITY
                    End If
                    If Not dblUNITPRICE.HasValue Then
                        sqlCmd.Parameters.Add("@UNITPRICE", SqlDbType.Float).Value = DBNull.Value
                    Else
                        sqlCmd.Parameters.Add("@UNITPRICE", SqlDbType.Float).Value = dblUNITPRICE
                    End If
                    If Not dblUNITPRICE_INCTAX.HasValue Then
                        sqlCmd.Parameters.Add("@UNITPRICE_INCTAX", SqlDbType.Float).Value = DBNull.Value
                    Else
                        sqlCmd.Parameters.Add("@UNITPRICE_INCTAX", SqlDbType.Float).Value = dblUNITPRICE_INCTAX
                    End If
                    If Not intBRANCHNO.HasValue Then
                        sqlCmd.Parameters.Add("@BRANCHNO", SqlDbType.Int).Value = DBNull.Value
                    Else
                        sqlCmd.Parameters.Add("@BRANCHNO", SqlDbType.Int).Value = intBRANCHNO
                    End If
                    If Not dblTAXRATE.HasValue Then
                        sqlCmd.Parameters.Add("@TAXRATE", SqlDbType.Float).Value = DBNull.Value
                    Else
                        sqlCmd.Parameters.Add("@TAXRATE", SqlDbType.Float).Value = dblTAXRATE
                    End If
                    If Not dblLINETOTAL_TAX.HasValue Then
                        sqlCmd.Parameters.Add("@LINETOTAL_TAX", SqlDbType.Float).Value = DBNull.Value
                    Else
                        sqlCmd.Parameters.Add("@LINETOTAL_TAX", SqlDbType.Float).Value = dblLINETOTAL_TAX
                    End If
                    If Not dblLINETOTAL_INCTAX.HasValue Then
                        sqlCmd.Parameters.Add("@LINETOTAL_INCTAX", SqlDbType.Float).Value = DBNull.Value
                    Else
                        sqlCmd.Parameters.Add("@LINETOTAL_INCTAX", SqlDbType.Float).Value = dblLINETOTAL_INCTAX
                    End If
                    If Not dtTRANSDATE.HasValue Then
                        sqlCmd.Parameters.Add("@TRANSDATE", SqlDbType.DateTime).Value = DBNull.Value
                    Else
                        ' SqlDbType.DateTime only covers the SQL datetime range; a Date outside
                        ' it, such as Date.MinValue, fails at execution and comes back wrapped.
                        sqlCmd.Parameters.Add("@TRANSDATE", SqlDbType.DateTime).Value = dtTRANSDATE
                    End If
                    If Not intX_VALTATIA_HDR_ID.HasValue Then
                        sqlCmd.Parameters.Add("@X_VALTATIA_HDR_ID", SqlDbType.Int).Value = DBNull.Value
                    Else
                        sqlCmd.Parameters.Add("@X_VALTATIA_HDR_ID", SqlDbType.Int).Value = intX_VALTATIA_HDR_ID
                    End If
                    If Not intX_VALTATIA_LINE_ID.HasValue Then
                        sqlCmd.Parameters.Add("@X_VALTATIA_LINE_ID", SqlDbType.Int).Value = DBNull.Value
                    Else
                        ' Parameters are matched by name, so the order of the Add calls does not
                        ' matter, but each @name in the VALUES clause must be added exactly once.
                        sqlCmd.Parameters.Add("@X_VALTATIA_LINE_ID", SqlDbType.Int).Value = intX_VALTATIA_LINE_ID
                    End If

                    ' Execute the insert command
                    sqlCmd.ExecuteNonQuery()
                End Using

                ' ----------------------------------------
                ' Get the ID created for the new record
                ' ----------------------------------------
                Using sqlCmd As SqlCommand = SqlCommandFactory.Create("SELECT @@Identity", scConnection, stTransaction)

                    ' Execute the query and get the new ID
                    Insert = CInt(sqlCmd.ExecuteScalar)

                End Using
            Catch thex As Threading.ThreadAbortException
                ' Caught first so a thread abort keeps its type rather than being turned into an
                ' ApplicationException.
                Throw
            Catch ex As Exception
                ' This catch also covers the identity read: if @@Identity is NULL, CInt throws and
                ' that error is wrapped here, with the original kept as InnerException.
                Throw New ApplicationException("clsSMSDR_INVLINES.Insert: Error inserting record to table ""DR_INVLINES"": " & ex.Message, ex)
            End Try

        End Function


    End Class
End Namespace
