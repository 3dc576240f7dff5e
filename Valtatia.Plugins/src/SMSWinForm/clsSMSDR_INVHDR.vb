' Writes invoice header rows to DR_INVHDR. Insert adds one row from a fixed list of 24 columns,
' then reads back the identity value the insert produced and returns it as an Integer. Update
' builds its SET list from whatever parameters the caller passes and changes the row whose SEQNO
' matches. Both run every command on the caller's connection and transaction. Failures come back
' as an ApplicationException naming the method and table, with the original as InnerException;
' ThreadAbortException is rethrown unchanged.
Imports System.Data.SqlClient

Namespace SMSWinForm
    Public Class clsSMSDR_INVHDR

        ''' <summary>
        ''' insert the record and returns the new ID
        ''' </summary>
        ''' <returns>Integer</returns>
        Friend Shared Function Insert(ByVal scConnection As SqlClient.SqlConnection, ByVal stTransaction As SqlClient.SqlTransaction, ByVal dtPOSTTIME As System.Nullable(Of Date), ByVal dtTRANSDATE As System.Nullable(Of Date), ByVal intACCNO As System.Nullable(Of Integer), ByVal intTRANSTYPE As System.Nullable(Of Integer), ByVal strINVNO As System.String, ByVal strREF1 As System.String, ByVal strREF2 As System.String, ByVal strNAME As System.String, ByVal dblSUBTOTAL As System.Nullable(Of Double), ByVal dblTAXTOTAL As System.Nullable(Of Double), ByVal strTAXINC As System.String, ByVal dtDUEDATE As System.Nullable(Of Date), ByVal strDELIVADDR1 As System.String, ByVal strDELIVADDR2 As System.String, ByVal strDELIVADDR3 As System.String, ByVal strDELIVADDR4 As System.String, ByVal strDELIVADDR5 As System.String, ByVal strDELIVADDR6 As System.String, ByVal intBRANCHNO As System.Nullable(Of Integer), ByVal strORD_REF As System.String, ByVal strCUSTORDERNO As System.String, ByVal intX_VALTATIA_HDR_ID As System.Nullable(Of Integer), ByVal intORDERLINE_NO As System.Nullable(Of Integer), ByVal dtXX_Imported As System.Nullable(Of Date)) As Integer
            ' The INSERT and the SELECT @@Identity that follows are separate commands on the same
            ' connection and transaction; @@Identity is the last identity value generated in that
            ' session, so the two must run back to back. @@Identity comes back as a decimal and
            ' CInt turns it into the result, e.g. 1042D becomes 1042. If no identity was
            ' generated, it is NULL, CInt throws, and the error is wrapped below.
            Try
                ' ---------------------
                ' INSERT record SQL
                ' ---------------------
                Using sqlCmd As SqlCommand = SqlCommandFactory.Create(
                        "INSERT INTO [DR_INVHDR] ([POSTTIME], [TRANSDATE], [ACCNO], [TRANSTYPE], [INVNO], [REF1], [REF2], [NAME], [SUBTOTAL], [TAXTOTAL], [TAXINC], [DUEDATE], [DELIVADDR1], [DELIVADDR2], [DELIVADDR3], [DELIVADDR4], [DELIVADDR5], [DELIVADDR6], [BRANCHNO], [ORD_REF], [CUSTORDERNO], [X_VALTATIA_HDR_ID], [ORDERLINE_NO], [XX_Imported]" &
                        ") VALUES (@POSTTIME, @TRANSDATE, @ACCNO, @TRANSTYPE, @INVNO, @REF1, @REF2, @NAME, @SUBTOTAL, @TAXTOTAL, @TAXINC, @DUEDATE, @DELIVADDR1, @DELIVADDR2, @DELIVADDR3, @DELIVADDR4, @DELIVADDR5, @DELIVADDR6, @BRANCHNO, @ORD_REF, @CUSTORDERNO, @X_VALTATIA_HDR_ID, @ORDERLINE_NO, @XX_Imported" &
                        ")", scConnection, stTransaction)
                    ' Add parameters
                    If Not dtPOSTTIME.HasValue Then
                        ' Each optional column follows one pattern: a Nullable without a value, or
                        ' a string that is Nothing, is bound as DBNull.Value. A parameter whose
                        ' Value is Nothing counts as not supplied and the statement fails for that
                        ' name, whereas DBNull writes SQL NULL.
                        sqlCmd.Parameters.Add("@POSTTIME", SqlDbType.DateTime).Value = DBNull.Value
                    Else
                        ' Assigning the Nullable(Of Date) boxes the Date it holds, so the
                        ' parameter receives a plain Date value.
                        sqlCmd.Parameters.Add("@POSTTIME", SqlDbType.DateTime).Value = dtPOSTTIME
                    End If
                    If Not dtTRANSDATE.HasValue Then
                        sqlCmd.Parameters.Add("@TRANSDATE", SqlDbType.DateTime).Value = DBNull.Value
                    Else
                        ' SqlDbType.DateTime only covers the SQL datetime range, so a Date outside
                        ' it, such as Date.MinValue, fails when the command executes and surfaces
                        ' as the wrapped ApplicationException.
                        sqlCmd.Parameters.Add("@TRANSDATE", SqlDbType.DateTime).Value = dtTRANSDATE
                    End If
                    If Not intACCNO.HasValue Then
                        sqlCmd.Parameters.Add("@ACCNO", SqlDbType.Int).Value = DBNull.Value
                    Else
                        sqlCmd.Parameters.Add("@ACCNO", SqlDbType.Int).Value = intACCNO
                    End If
                    If Not intTRANSTYPE.HasValue Then
                        sqlCmd.Parameters.Add("@TRANSTYPE", SqlDbType.Int).Value = DBNull.Value
                    Else
                        sqlCmd.Parameters.Add("@TRANSTYPE", SqlDbType.Int).Value = intTRANSTYPE
                    End If
                    If strINVNO Is Nothing Then
                        ' Only Nothing becomes NULL; a zero-length string is written as it is.
                        ' NVarChar is given no size, so the parameter size is taken from the
                        ' length of the value.
                        sqlCmd.Parameters.Add("@INVNO", SqlDbType.NVarChar).Value = DBNull.Value
                    Else
                        sqlCmd.Parameters.Add("@INVNO", SqlDbType.NVarChar).Value = strINVNO
                    End If
                    If strREF1 Is Nothing Then
                        sqlCmd.Parameters.Add("@REF1", SqlDbType.NVarChar).Value = DBNull.Value
                    Else
                        sqlCmd.Parameters.Add("@REF1", SqlDbType.NVarChar).Value = strREF1
                    End If
                    If strREF2 Is Nothing Then
                        sqlCmd.Parameters.Add("@REF2", SqlDbType.NVarChar).Value = DBNull.Value
                    Else
                        sqlCmd.Parameters.Add("@REF2", SqlDbType.NVarChar).Value = strREF2
                    End If
                    If strNAME Is Nothing Then
                        sqlCmd.Parameters.Add("@NAME", SqlDbType.NVarChar).Value = DBNull.Value
                    Else
                        sqlCmd.Parameters.Add("@NAME", SqlDbType.NVarChar).Value = strNAME
                    End If
                    If Not dblSUBTOTAL.HasValue Then
                        ' SUBTOTAL and TAXTOTAL are stored exactly as passed as SQL float; nothing
                        ' here adds or checks them against each other.
                        sqlCmd.Parameters.Add("@SUBTOTAL", SqlDbType.Float).Value = DBNull.Value
                    Else
                        sqlCmd.Parameters.Add("@SUBTOTAL", SqlDbType.Float).Value = dblSUBTOTAL
                    End If
                    If Not dblTAXTOTAL.HasValue Then
                        sqlCmd.Parameters.Add("@TAXTOTAL", SqlDbType.Float).Value = DBNull.Value
                    Else
                        sqlCmd.Parameters.Add("@TAXTOTAL", SqlDbType.Float).Value = dblTAXTOTAL
                    End If
                    If strTAXINC Is Nothing Then
                        ' TAXINC is bound as fixed-length Char with no size set, so the length
                        ' comes from the string passed in.
                        sqlCmd.Parameters.Add("@TAXINC", SqlDbType.Char).Value = DBNull.Value
                    Else
                        sqlCmd.Parameters.Add("@TAXINC", SqlDbType.Char).Value = strTAXINC
                    End If
                    If Not dtDUEDATE.HasValue Then
                        sqlCmd.Parameters.Add("@DUEDATE", SqlDbType.DateTime).Value = DBNull.Value
                    Else
                        sqlCmd.Parameters.Add("@DUEDATE", SqlDbType.DateTime).Value = dtDUEDATE
                    End If
                    If strDELIVADDR1 Is Nothing Then
                        sqlCmd.Parameters.Add("@DELIVADDR1", SqlDbType.NVarChar).Value = DBNull.Value
                    Else
                        sqlCmd.Parameters.Add("@DELIVADDR1", SqlDbType.NVarChar).Value = strDELIVADDR1
                    End If
                    If strDELIVADDR2 Is Nothing Then
                        sqlCmd.Parameters.Add("@DELIVADDR2", SqlDbType.NVarChar).Value = DBNull.Value
                    Else
                        sqlCmd.Parameters.Add("@DELIVADDR2", SqlDbType.NVarChar).Value = strDELIVADDR2
                    End If
                    If strDELIVADDR3 Is Nothing Then
                        sqlCmd.Parameters.Add("@DELIVADDR3", SqlDbType.NVarChar).Value = DBNull.Value
                    Else
                        sqlCmd.Parameters.Add("@DELIVADDR3", SqlDbType.NVarChar).Value = strDELIVADDR3
                    End If
                    If strDELIVADDR4 Is Nothing Then
                        sqlCmd.Parameters.Add("@DELIVADDR4", SqlDbType.NVarChar).Value = DBNull.Value
                    Else
                        sqlCmd.Parameters.Add("@DELIVADDR4", SqlDbType.NVarChar).Value = strDELIVADDR4
                    End If
                    If strDELIVADDR5 Is Nothing Then
                        sqlCmd.Parameters.Add("@DELIVADDR5", SqlDbType.NVarChar).Value = DBNull.Value
                    Else
                        sqlCmd.Parameters.Add("@DELIVADDR5", SqlDbType.NVarChar).Value = strDELIVADDR5
                    End If
                    If strDELIVADDR6 Is Nothing Then
                        sqlCmd.Parameters.Add("@DELIVADDR6", SqlDbType.NVarChar).Value = DBNull.Value
                    Else
                        sqlCmd.Parameters.Add("@DELIVADDR6", SqlDbType.NVarChar).Value = strDELIVADDR6
                    End If
                    If Not intBRANCHNO.HasValue Then
                        sqlCmd.Parameters.Add("@BRANCHNO", SqlDbType.Int).Value = DBNull.Value
                    Else
                        sqlCmd.Parameters.Add("@BRANCHNO", SqlDbType.Int).Value = intBRANCHNO
                    End If
                    If strORD_REF Is Nothing Then
                        sqlCmd.Parameters.Add("@ORD_REF", SqlDbType.NVarChar).Value = DBNull.Value
                    Else
                        sqlCmd.Parameters.Add("@ORD_REF", SqlDbType.NVarChar).Value = strORD_REF
                    End If
                    If strCUSTORDERNO Is Nothing Then
                        sqlCmd.Parameters.Add("@CUSTORDERNO", SqlDbType.NVarChar).Value = DBNull.Value
                    Else
                        sqlCmd.Parameters.Add("@CUSTORDERNO", SqlDbType.NVarChar).Value = strCUSTORDERNO
                    End If
                    If Not intX_VALTATIA_HDR_ID.HasValue Then
                        sqlCmd.Parameters.Add("@X_VALTATIA_HDR_ID", SqlDbType.Int).Value = DBNull.Value
                    Else
                        sqlCmd.Parameters.Add("@X_VALTATIA_HDR_ID", SqlDbType.Int).Value = intX_VALTATIA_HDR_ID
                    End If
                    If Not intORDERLINE_NO.HasValue Then
                        sqlCmd.Parameters.Add("@ORDERLINE_NO", SqlDbType.Int).Value = DBNull.Value
                    Else
                        sqlCmd.Parameters.Add("@ORDERLINE_NO", SqlDbType.Int).Value = intORDERLINE_NO
                    End If
                    If Not dtXX_Imported.HasValue Then
                        sqlCmd.Parameters.Add("@XX_Imported", SqlDbType.DateTime).Value = DBNull.Value
                    Else
                        ' Parameters are matched to the SQL by name, not by position, so the order
                        ' of these Add calls need not follow the column list; every @name in the
                        ' VALUES clause needs exactly one matching Add.
                        sqlCmd.Parameters.Add("@XX_Imported", SqlDbType.DateTime).Value = dtXX_Imported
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
                ' Caught ahead of the general handler so a thread abort keeps its own type instead
                ' of being wrapped in ApplicationException; the runtime raises it again at the end
                ' of the catch in any case.
                Throw
            Catch ex As Exception
                ' The message starts with the method and table name and appends the inner message;
                ' ex stays available as InnerException for the full detail.
                Throw New ApplicationException("clsSMSDR_INVHDR.Insert: Error inserting record to table ""DR_INVHDR"": " & ex.Message, ex)
            End Try

        End Function

#Region "Synchronisation Methods"
        ''' <summary>
        ''' Update existing record in table
        ''' Table params to SQL params related by column name suffix
        ''' </summary>
        Friend Shared Sub Update(ByVal scConnection As SqlClient.SqlConnection, ByVal stTransaction As SqlClient.SqlTransaction, ByVal intSEQNO As Integer, ByVal ParamArray aspParams() As SqlClient.SqlParameter)
            ' Collects one "[Col] = @Col" clause per parameter, taking the column name from the
            ' parameter name without its "@". So the caller names each parameter after its column,
            ' e.g. @REF1 and @NAME give "UPDATE [DR_INVHDR] SET [REF1] = @REF1, [NAME] = @NAME
            ' WHERE [SEQNO] = @SEQNO".
            Dim asAssignments As New Generic.List(Of String)

            ' With no parameters the SET list is empty, the statement is not valid SQL, and the
            ' error returns as the wrapped ApplicationException. Each SqlParameter can belong to
            ' only one collection, so the caller must pass new parameter objects on every call.
            Try
                ' Process aspParams into assignment clauses for the UPDATE statement
                For Each spParam As SqlClient.SqlParameter In aspParams

                    ' The name check runs before any SQL is built, so one bad name ends the call
                    ' before a command exists or a row is touched.
                    If Not spParam.ParameterName.StartsWith("@") Then
                        ' This throw is caught by the general Catch below and wrapped again, e.g.
                        ' a parameter named REF1 ends up inside the "clsSMSDR_INVHDR.Update"
                        ' message.
                        Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & spParam.ParameterName)
                    End If
                    ' Surround column name with square brackets to allow for column names containing spaces
                    ' Columns require square brackets
                    asAssignments.Add("[" & spParam.ParameterName.TrimStart("@"c) & "] = " & spParam.ParameterName)
                Next

                ' Create SqlCommand for UPDATE statement
                Using sqlCmd As SqlCommand = SqlCommandFactory.Create("UPDATE [DR_INVHDR] SET " & String.Join(", ", asAssignments.ToArray) & " WHERE [SEQNO] = @SEQNO", scConnection, stTransaction)

                    ' Add parameters
                    sqlCmd.Parameters.Add("@SEQNO", SqlDbType.Int).Value = intSEQNO

                    ' Add assignment parameters
                    sqlCmd.Parameters.AddRange(aspParams)

                    ' Execute the assignment command
                    sqlCmd.ExecuteNonQuery()

                End Using

            Catch tex As Threading.ThreadAbortException
                ' Same reason as in Insert: an abort is passed on with its own type, not wrapped.
                Throw
            Catch ex As Exception
                ' Wrap error and add message text
                Throw New ApplicationException("clsSMSDR_INVHDR.Update: Error updating record in table ""DR_INVHDR"": " & ex.Message, ex)
            End Try

        End Sub
#End Region

    End Class
End Namespace
