Imports System.Data.SqlClient


Namespace SMSWinForm
''' <summary>
''' Shared data-access helpers for the CompanyContact table; each method runs its commands on the
''' SqlConnection passed in.
''' </summary>
Public Class clsSMSCompanyContact

    ''' <summary>
    ''' Returns the CompanyContactID of the contact with the given company ID and
    ''' SalesForceContactSFID, or -1 when none matches; if several rows match, the loop leaves the
    ''' ID from the last row read. Because both columns must match, the same SFID under a different
    ''' company is not found.
    ''' </summary>
    Friend Shared Function GetCompanyContactIDBySalesForceContactSFID(ByVal sqlConn As SqlConnection, ByVal intCompanyID As Integer, ByVal strSalesForceContactSFID As String) As Integer
        GetCompanyContactIDBySalesForceContactSFID = -1
        Using sqlcmd = SqlCommandFactory.Create("SELECT CompanyContactID FROM CompanyContact WHERE [CompanyID]=@CompanyID AND (SalesForceContactSFID = @SalesForceContactSFID)", sqlConn, Nothing)
            With sqlcmd
                .Parameters.AddWithValue("@CompanyID", intCompanyID)
                ' The SFID is bound with AddWithValue, so its SQL type is inferred from the string
                ' value.
                .Parameters.AddWithValue("@SalesForceContactSFID", strSalesForceContactSFID)
            End With
            Using sqlreader As SqlDataReader = sqlcmd.ExecuteReader
                While (sqlreader.Read())
                    GetCompanyContactIDBySalesForceContactSFID = CInt(sqlreader.Item(0))
                End While
                sqlreader.Close()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Returns active contacts of active companies that have EnableSMSBroadcast set, ordered by
    ''' company name, with name, phone, email and the seven weekday flags, in a DataTable named
    ''' "CompanyContact". SqlDataAdapter.Fill opens the connection itself if it is closed and closes
    ''' it again afterwards.
    ''' </summary>
    Friend Shared Function GetCompanyContactSMSBroadCast(ByVal sqlConn As SqlConnection) As DataTable
        'purpose: return GetCompanyContactSMSBroadCast DataTable
        Using sqlcmd As SqlCommand = SqlCommandFactory.Create("SELECT [Company].CompanyName, [CompanyContact].CompanyContactFirstName, [CompanyContact].CompanyContactLastName, [CompanyContact].CompanyContactMobile, [CompanyContact].CompanyContactNo, [CompanyContact].CompanyEmail  , [CompanyContact].CompanyContactSunday, [CompanyContact].CompanyContactMonday, [CompanyContact].CompanyContactTuesday, [CompanyContact].CompanyContactWednesday , [CompanyContact].CompanyContactThursday, [CompanyContact].CompanyContactFriday, [CompanyContact].CompanyContactSaturday FROM [CompanyContact] INNER JOIN [Company] ON [CompanyContact].CompanyID = [Company].CompanyID WHERE [Company].CompanyInactive=0 AND [CompanyContact].EnableSMSBroadcast=1 AND [CompanyContact].CompanyContactInactive=0 ORDER BY [Company].CompanyName", sqlConn, Nothing)
            Dim da As New SqlClient.SqlDataAdapter(sqlcmd)
            GetCompanyContactSMSBroadCast = New DataTable("CompanyContact")
            da.Fill(GetCompanyContactSMSBroadCast)
        End Using
    End Function

    ''' <summary>
    ''' Inserts one CompanyContact row and returns its new ID. In the parameter list the Wednesday
    ''' flag comes after Completed, not between Tuesday and Thursday, so positional callers must
    ''' follow the signature rather than weekday order. The mobile number and the call-back date are
    ''' the only values turned into DBNull when Nothing.
    ''' </summary>
    Friend Shared Function Insert(ByVal scConnection As SqlConnection, ByVal intCompanyID As Integer, ByVal strCompanyContactFirstName As String, ByVal strCompanyContactLastName As String, _
    ByVal strCompanyContactNo As String, ByVal strCompanyFaxNo As String, ByVal strCompanyEmail As String, ByVal blnCompanyContactInactive As Boolean, _
    ByVal blnCompanyContactSunday As Boolean, ByVal blnCompanyContactMonday As Boolean, ByVal blnCompanyContactTuesday As Boolean, ByVal blnCompanyContactThursday As Boolean, _
    ByVal blnCompanyContactFriday As Boolean, ByVal blnCompanyContactSaturday As Boolean, ByVal blnCompanyContactCompleted As Boolean, ByVal blnCompanyContactWednesday As Boolean, _
    ByVal dtCompanyContactAnotherCallDateTime As Nullable(Of Date), ByVal strCompanyContactCallTime As String, ByVal strCompanyContactMobile As String) As Integer

        Try
            'Create SQL statement to insert record to CompanyContact table
            Using sqlcmd = SqlCommandFactory.Create("INSERT INTO [CompanyContact] " & _
            "([CompanyID], [CompanyContactFirstName], [CompanyContactLastName], [CompanyContactNo], [CompanyFaxNo], [CompanyEmail], [CompanyContactInactive], " & _
            "[CompanyContactSunday], [CompanyContactMonday], [CompanyContactTuesday], [CompanyContactThursday], [CompanyContactFriday], " & _
            "[CompanyContactSaturday], [CompanyContactCompleted], [CompanyContactWednesday], " & _
            "[CompanyContactAnotherCallDateTime], [CompanyContactCallTime], [CompanyContactMobile]) " & _
            "VALUES (@CompanyID, @CompanyContactFirstName, @CompanyContactLastName, @CompanyContactNo, @CompanyFaxNo, @CompanyEmail, " & _
            "@CompanyContactInactive, " & _
            "@CompanyContactSunday, @CompanyContactMonday, @CompanyContactTuesday, @CompanyContactThursday, @CompanyContactFriday, " & _
            "@CompanyContactSaturday, @CompanyContactCompleted, @CompanyContactWednesday, " & _
            "@CompanyContactAnotherCallDateTime, @CompanyContactCallTime, @CompanyContactMobile)", scConnection, Nothing)

                sqlcmd.Parameters.Add("@CompanyID", SqlDbType.Int).Value = intCompanyID
                sqlcmd.Parameters.Add("@CompanyContactFirstName", SqlDbType.NVarChar).Value = strCompanyContactFirstName
                sqlcmd.Parameters.Add("@CompanyContactLastName", SqlDbType.NVarChar).Value = strCompanyContactLastName
                sqlcmd.Parameters.Add("@CompanyContactNo", SqlDbType.NVarChar).Value = strCompanyContactNo
                sqlcmd.Parameters.Add("@CompanyFaxNo", SqlDbType.NVarChar).Value = strCompanyFaxNo
                sqlcmd.Parameters.Add("@CompanyEmail", SqlDbType.NVarChar).Value = strCompanyEmail
                sqlcmd.Parameters.Add("@CompanyContactInactive", SqlDbType.Bit).Value = blnCompanyContactInactive
                sqlcmd.Parameters.Add("@CompanyContactSunday", SqlDbType.Bit).Value = blnCompanyContactSunday
                sqlcmd.Parameters.Add("@CompanyContactMonday", SqlDbType.Bit).Value = blnCompanyContactMonday
                sqlcmd.Parameters.Add("@CompanyContactTuesday", SqlDbType.Bit).Value = blnCompanyContactTuesday
                sqlcmd.Parameters.Add("@CompanyContactThursday", SqlDbType.Bit).Value = blnCompanyContactThursday
                sqlcmd.Parameters.Add("@CompanyContactFriday", SqlDbType.Bit).Value = blnCompanyContactFriday
                sqlcmd.Parameters.Add("@CompanyContactSaturday", SqlDbType.Bit).Value = blnCompanyContactSaturday
                sqlcmd.Parameters.Add("@CompanyContactCompleted", SqlDbType.Bit).Value = blnCompanyContactCompleted
                sqlcmd.Parameters.Add("@CompanyContactWednesday", SqlDbType.Bit).Value = blnCompanyContactWednesday

                'check for null datetime value
                If dtCompanyContactAnotherCallDateTime Is Nothing Then
                    ' A Nothing nullable date has to be sent as DBNull.Value so the column is
                    ' stored as NULL.
                    sqlcmd.Parameters.Add("@CompanyContactAnotherCallDateTime", SqlDbType.DateTime).Value = DBNull.Value
                Else
                    sqlcmd.Parameters.Add("@CompanyContactAnotherCallDateTime", SqlDbType.DateTime).Value = dtCompanyContactAnotherCallDateTime
                End If

                sqlcmd.Parameters.Add("@CompanyContactCallTime", SqlDbType.NVarChar).Value = strCompanyContactCallTime
                ' Only the mobile number is mapped to DBNull here; the other string parameters are
                ' passed straight through.
                If strCompanyContactMobile Is Nothing Then
                    sqlcmd.Parameters.Add("@CompanyContactMobile", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    sqlcmd.Parameters.Add("@CompanyContactMobile", SqlDbType.NVarChar).Value = strCompanyContactMobile
                End If

                'Execute insert statement
                sqlcmd.ExecuteNonQuery()
            End Using

            'get inserted record id
            Using sqlcmdID = SqlCommandFactory.Create("SELECT @@Identity", scConnection, Nothing)
                ' A second command on the same connection reads @@Identity, so it has to run after
                ' ExecuteNonQuery and before any other insert on that connection; the value comes
                ' back as a Decimal and CInt converts it.
                Insert = CInt(sqlcmdID.ExecuteScalar())
            End Using
        Catch ex As Exception
            ' Any failure, including in the identity read, is rethrown as ApplicationException
            ' with the table name and the original as InnerException.
            Throw New ApplicationException("clsSMSCompanyContact.Insert: Error inserting record to table ""CompanyContact"": " & ex.Message, ex)
        End Try
    End Function

    ''' <summary>
    ''' Same insert as Insert with one extra column, SalesForceContactSFID, stored as NULL when
    ''' Nothing; the same Wednesday-after-Completed argument order applies, and the new ID is read
    ''' back the same way.
    ''' </summary>
    Friend Shared Function InsertSalesForceContact(ByVal scConnection As SqlConnection, ByVal intCompanyID As Integer, ByVal strCompanyContactFirstName As String, ByVal strCompanyContactLastName As String, _
    ByVal strCompanyContactNo As String, ByVal strCompanyFaxNo As String, ByVal strCompanyEmail As String, ByVal blnCompanyContactInactive As Boolean, _
    ByVal blnCompanyContactSunday As Boolean, ByVal blnCompanyContactMonday As Boolean, ByVal blnCompanyContactTuesday As Boolean, ByVal blnCompanyContactThursday As Boolean, _
    ByVal blnCompanyContactFriday As Boolean, ByVal blnCompanyContactSaturday As Boolean, ByVal blnCompanyContactCompleted As Boolean, ByVal blnCompanyContactWednesday As Boolean, _
    ByVal dtCompanyContactAnotherCallDateTime As Nullable(Of Date), ByVal strCompanyContactCallTime As String, ByVal strCompanyContactMobile As String, ByVal strSalesForceContactSFID As String) As Integer

        Try
            'Create SQL statement to insert record to CompanyContact table
            Using sqlcmd = SqlCommandFactory.Create("INSERT INTO [CompanyContact] " & _
            "([CompanyID], [CompanyContactFirstName], [CompanyContactLastName], [CompanyContactNo], [CompanyFaxNo], [CompanyEmail], [CompanyContactInactive], " & _
            "[CompanyContactSunday], [CompanyContactMonday], [CompanyContactTuesday], [CompanyContactThursday], [CompanyContactFriday], " & _
            "[CompanyContactSaturday], [CompanyContactCompleted], [CompanyContactWednesday], " & _
            "[CompanyContactAnotherCallDateTime], [CompanyContactCallTime], [CompanyContactMobile], [SalesForceContactSFID]) " & _
            "VALUES (@CompanyID, @CompanyContactFirstName, @CompanyContactLastName, @CompanyContactNo, @CompanyFaxNo, @CompanyEmail, " & _
            "@CompanyContactInactive, " & _
            "@CompanyContactSunday, @CompanyContactMonday, @CompanyContactTuesday, @CompanyContactThursday, @CompanyContactFriday, " & _
            "@CompanyContactSaturday, @CompanyContactCompleted, @CompanyContactWednesday, " & _
            "@CompanyContactAnotherCallDateTime, @CompanyContactCallTime, @CompanyContactMobile, @SalesForceContactSFID)", scConnection, Nothing)

                sqlcmd.Parameters.Add("@CompanyID", SqlDbType.Int).Value = intCompanyID
                sqlcmd.Parameters.Add("@CompanyContactFirstName", SqlDbType.NVarChar).Value = strCompanyContactFirstName
                sqlcmd.Parameters.Add("@CompanyContactLastName", SqlDbType.NVarChar).Value = strCompanyContactLastName
                sqlcmd.Parameters.Add("@CompanyContactNo", SqlDbType.NVarChar).Value = strCompanyContactNo
                sqlcmd.Parameters.Add("@CompanyFaxNo", SqlDbType.NVarChar).Value = strCompanyFaxNo
                sqlcmd.Parameters.Add("@CompanyEmail", SqlDbType.NVarChar).Value = strCompanyEmail
                sqlcmd.Parameters.Add("@CompanyContactInactive", SqlDbType.Bit).Value = blnCompanyContactInactive
                sqlcmd.Parameters.Add("@CompanyContactSunday", SqlDbType.Bit).Value = blnCompanyContactSunday
                sqlcmd.Parameters.Add("@CompanyContactMonday", SqlDbType.Bit).Value = blnCompanyContactMonday
                sqlcmd.Parameters.Add("@CompanyContactTuesday", SqlDbType.Bit).Value = blnCompanyContactTuesday
                sqlcmd.Parameters.Add("@CompanyContactThursday", SqlDbType.Bit).Value = blnCompanyContactThursday
                sqlcmd.Parameters.Add("@CompanyContactFriday", SqlDbType.Bit).Value = blnCompanyContactFriday
                sqlcmd.Parameters.Add("@CompanyContactSaturday", SqlDbType.Bit).Value = blnCompanyContactSaturday
                sqlcmd.Parameters.Add("@CompanyContactCompleted", SqlDbType.Bit).Value = blnCompanyContactCompleted
                sqlcmd.Parameters.Add("@CompanyContactWednesday", SqlDbType.Bit).Value = blnCompanyContactWednesday

                'check for null datetime value
                If dtCompanyContactAnotherCallDateTime Is Nothing Then
                    sqlcmd.Parameters.Add("@CompanyContactAnotherCallDateTime", SqlDbType.DateTime).Value = DBNull.Value
                Else
                    sqlcmd.Parameters.Add("@CompanyContactAnotherCallDateTime", SqlDbType.DateTime).Value = dtCompanyContactAnotherCallDateTime
                End If

                sqlcmd.Parameters.Add("@CompanyContactCallTime", SqlDbType.NVarChar).Value = strCompanyContactCallTime
                If strCompanyContactMobile Is Nothing Then
                    sqlcmd.Parameters.Add("@CompanyContactMobile", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    sqlcmd.Parameters.Add("@CompanyContactMobile", SqlDbType.NVarChar).Value = strCompanyContactMobile
                End If
                If strSalesForceContactSFID Is Nothing Then
                    sqlcmd.Parameters.Add("@SalesForceContactSFID", SqlDbType.NVarChar).Value = DBNull.Value
                Else
                    sqlcmd.Parameters.Add("@SalesForceContactSFID", SqlDbType.NVarChar).Value = strSalesForceContactSFID
                End If

                'Execute insert statement
                sqlcmd.ExecuteNonQuery()
            End Using

            'get inserted record id
            Using sqlcmdID = SqlCommandFactory.Create("SELECT @@Identity", scConnection, Nothing)
                InsertSalesForceContact = CInt(sqlcmdID.ExecuteScalar())
            End Using
        Catch ex As Exception
            Throw New ApplicationException("clsSMSCompanyContact.Insert: Error inserting record to table ""CompanyContact"": " & ex.Message, ex)
        End Try
    End Function

    Friend Shared Sub Update(ByVal scConnection As SqlConnection, ByVal intCompanyContactID As Integer, ByVal ParamArray aspParams() As SqlParameter)
        Dim strSetParams As New List(Of String)
        Try
            For Each p As SqlParameter In aspParams
                ' A name without '@' is rejected before any SQL is built; the Catch below then
                ' wraps this exception a second time, so the caller sees it as InnerException.
                If Not p.ParameterName.StartsWith("@") Then
                    Throw New ApplicationException("Parameter name missing leading '@'. Parameter: " & p.ParameterName)
                End If
                ' TrimStart drops all leading '@' characters, so "@@Name" would map to column
                ' [Name] while the parameter keeps its full name.
                strSetParams.Add("[" & p.ParameterName.TrimStart("@"c) & "] = " & p.ParameterName)
            Next
            'Create SQL statement to update record in table
            Using sqlcmd = SqlCommandFactory.Create("UPDATE [CompanyContact] SET " & String.Join(", ", strSetParams.ToArray()) & " WHERE [CompanyContactID] = @CompanyContactID", scConnection, Nothing)
                sqlcmd.Parameters.Add("@CompanyContactID", SqlDbType.Int).Value = intCompanyContactID
                sqlcmd.Parameters.AddRange(aspParams)

                ' The affected row count is not checked, so an ID that matches no contact
                ' completes without error.
                sqlcmd.ExecuteNonQuery()
            End Using
        Catch ex As Exception
            ' Both the '@' check and SQL errors end up here and are wrapped with the table name.
            Throw New ApplicationException("clsSMSCompanyContact.Update: Error updating record in table ""CompanyContact"": " & ex.Message, ex)
        End Try
    End Sub

End Class
End Namespace
