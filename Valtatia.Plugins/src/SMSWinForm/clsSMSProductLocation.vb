' Looks up, creates and lists rows of the ProductLocation table over a caller-supplied
' SqlConnection, building every command through SqlCommandFactory.Create. GetID is the lookup
' path: it searches active rows by description and, when asked, falls through to the
' identity-generating Insert to create the missing row. A second Insert overload writes a
' caller-chosen ID by switching IDENTITY_INSERT on and off around the statement. Lookups report
' not found as -1, while both Insert overloads and the table loader rethrow any failure as an
' ApplicationException that keeps the original exception as its inner exception.
Imports System.Data.SqlClient

Namespace SMSWinForm
Public Class clsSMSProductLocation
    ''' <summary>
    ''' Returns the smallest ProductLocationID, because the query sorts ascending and keeps one row;
    ''' an empty table leaves the -1 default, so callers must treat -1 as no locations at all.
    ''' </summary>
    Friend Shared Function GetFirstID(cnn As SqlConnection) As Integer
        Dim intProductLocationIDToReturn As Integer = -1

        Using sqlReader As SqlDataReader = SqlCommandFactory.Create("SELECT TOP (1) ProductLocationID FROM ProductLocation ORDER BY ProductLocationID", cnn, Nothing).ExecuteReader
            ' TOP (1) means this loop body runs at most once.
            Do While sqlReader.Read
                intProductLocationIDToReturn = CType(sqlReader(0), Integer)
            Loop
            sqlReader.Close()
        End Using


        Return intProductLocationIDToReturn
    End Function

    'Used by other modules to get ProductLocationID
    ''' <summary>
    ''' Returns the ProductLocation record ID 
    ''' </summary>
    Friend Shared Function GetID(sqlConn As SqlConnection, strProductLocationDescription As String, Optional ByVal blnForceInsert As Boolean = False) As Integer
        ' -1 is also the result returned when no active row matches and blnForceInsert is False.
        Dim intProductLocationIDToReturn As Integer = -1

        Using sqlCmd As SqlCommand = SqlCommandFactory.Create("SELECT ProductLocationID FROM ProductLocation WHERE (ProductLocationDescription = @ProductLocationDescription) AND ProductLocationActive=1", sqlConn, Nothing)
            sqlCmd.Parameters.AddWithValue("@ProductLocationDescription", strProductLocationDescription).Value = strProductLocationDescription
            Dim sqlReader As SqlDataReader = sqlCmd.ExecuteReader()
            ' Only active rows match; if several active rows share the description, each read
            ' overwrites the variable, so the ID of the last row read wins.
            Do While sqlReader.Read()
                intProductLocationIDToReturn = CType(sqlReader(0), Integer)
            Loop
            ' The reader has to be closed before Insert runs on the same connection, since
            ' SqlClient refuses a second command on a connection with an open reader unless
            ' multiple active result sets are enabled.
            sqlReader.Close()

            If intProductLocationIDToReturn = -1 And blnForceInsert = True Then ' if specified that record doesn't exist and that a new one should be created
                ' The forced insert always creates the row as active, so a later GetID with the
                ' same description finds it; an inactive row with that description is ignored and
                ' a second row with the same description is added.
                intProductLocationIDToReturn = Insert(sqlConn, strProductLocationDescription, True)
            End If
        End Using

        Return intProductLocationIDToReturn
    End Function

    'Insert used if a record doesn't exist by upper code
    Friend Shared Function Insert(scConnection As SqlConnection, strProductLocationDescription As String, blnProductLocationActive As Boolean) As Integer

        Dim intProductLocationID As Integer = -1

        Try
            ' Insert record
            Using sqlCmd As SqlCommand = SqlCommandFactory.Create("INSERT INTO [ProductLocation] ([ProductLocationDescription], [ProductLocationActive]) VALUES (@ProductLocationDescription, @ProductLocationActive)", scConnection, Nothing)
                sqlCmd.Parameters.Add("@ProductLocationDescription", SqlDbType.NVarChar).Value = strProductLocationDescription
                sqlCmd.Parameters.Add("@ProductLocationActive", SqlDbType.Bit).Value = blnProductLocationActive
                sqlCmd.ExecuteNonQuery()

            End Using

            ' Get newly inserted record id
            Using sqlCmd As SqlCommand = SqlCommandFactory.Create("SELECT @@Identity", scConnection, Nothing)
                ' @@Identity is read by a separate command straight after the insert, so the two
                ' commands must run in this order on the same connection; the numeric result is
                ' converted to Integer.
                intProductLocationID = CType(sqlCmd.ExecuteScalar(), Integer)
            End Using

        Catch ex As Exception
            Throw New ApplicationException("clsSMSProductLocation.Insert: Error inserting record to table ""ProductLocation"": " & ex.Message, ex)
        End Try

        Return intProductLocationID

    End Function

    ''' <summary>
    ''' Stores the row under a caller-chosen key, e.g. intProductLocationID 7 is saved as 7 instead
    ''' of the next identity value; IDENTITY_INSERT is switched on and back off inside one batch,
    ''' and a key that already exists makes the insert fail and surface as an ApplicationException.
    ''' </summary>
    Friend Shared Sub Insert(scConnection As SqlConnection, intProductLocationID As Integer, strProductLocationDescription As String, blnProductLocationActive As Boolean)
        Try
            ' Insert record
            Using sqlCmd As SqlCommand = SqlCommandFactory.Create("SET IDENTITY_INSERT [ProductLocation] ON;" & _
                                                       " INSERT INTO [ProductLocation] ([ProductLocationID], [ProductLocationDescription], [ProductLocationActive]) VALUES (@ProductLocationID, @ProductLocationDescription, @ProductLocationActive)" & _
                                                       " SET IDENTITY_INSERT [ProductLocation] OFF;", scConnection, Nothing)
                sqlCmd.Parameters.Add("@ProductLocationID", SqlDbType.Int).Value = intProductLocationID
                sqlCmd.Parameters.Add("@ProductLocationDescription", SqlDbType.NVarChar).Value = strProductLocationDescription
                sqlCmd.Parameters.Add("@ProductLocationActive", SqlDbType.Bit).Value = blnProductLocationActive
                sqlCmd.ExecuteNonQuery()
            End Using

        Catch ex As Exception
            Throw New ApplicationException("clsSMSProductLocation.Insert: Error inserting record to table ""ProductLocation"": " & ex.Message, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Loads every row, active and inactive alike, into a new DataTable named ProductLocation.
    ''' </summary>
    Friend Shared Function GetProductLocationDataTable(scConnection As SqlConnection) As DataTable
        Dim dtProductLocations As DataTable
        Try
            Using sqlCmd As SqlCommand = SqlCommandFactory.Create("SELECT [ProductLocationID], [ProductLocationDescription], [ProductLocationActive] FROM [ProductLocation]", scConnection, Nothing)
                Using sqlAdapter As New SqlDataAdapter(sqlCmd)
                    dtProductLocations = New DataTable("ProductLocation")
                    sqlAdapter.Fill(dtProductLocations)
                End Using
            End Using
        Catch ex As Exception
            Throw New ApplicationException("clsSMSProductLocation.GetProductLocationDatatable: Error retrieving data from table ""ProductLocation"": " & ex.Message, ex)
        End Try

        Return dtProductLocations
    End Function
End Class
End Namespace
