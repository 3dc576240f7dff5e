' Finds, creates and lists ProductLocation rows on a connection the caller owns. GetID resolves an
' active location description to its ID and, with blnForceInsert, creates a missing one through
' the Insert overload that lets the server assign the identity. The other Insert overload stores a
' caller-chosen ID. GetDataSet and GetProductLocationDataTable run the same unfiltered query and
' differ only in returning the rows inside a DataSet or as a standalone DataTable.
Imports System.Data.SqlClient
Imports System.Data

Namespace PlantControlSystem

    Public Class clsPCSProductLocation

        Friend Shared Function GetID(ByVal scConnection As SqlConnection, ByVal strProductLocation As String, Optional ByVal blnForceInsert As Boolean = False) As Integer
            ' -1 is returned when no active location matches the description exactly and
            ' blnForceInsert is False.
            GetID = -1
            Using cmd As SqlCommand = SqlCommandFactory.Create("SELECT fldProductLocationID FROM ProductLocation WHERE (fldProductLocationDescription = @fldProductLocationDescription) AND fldProductLocationActive=1", scConnection, Nothing)
                ' AddWithValue infers the parameter type from the value, so a string description
                ' is sent as NVarChar. ExecuteReader needs scConnection to be open.
                cmd.Parameters.AddWithValue("@fldProductLocationDescription", strProductLocation)

                Using dr As SqlDataReader = cmd.ExecuteReader
                    ' With several active matches, each row overwrites the result and the last row
                    ' read wins.
                    While dr.Read
                        GetID = dr.Item(0)
                    End While
                    dr.Close()
                End Using
                ' Inactive rows are ignored by the lookup, so forcing an inactive description adds
                ' a new active row rather than reactivating the old one.
                If GetID = -1 And blnForceInsert = True Then
                    GetID = Insert(scConnection, strProductLocation, True)
                End If
            End Using

        End Function

        ' ADO NET Helper Method
        Friend Shared Function Insert( _
            ByVal scConnection As SqlConnection, _
                ByVal strProductLocationDescription As String, _
                ByVal blnProductLocationActive As Boolean) _
            As Integer
            Dim intProductLocationID As Integer = -1
            Try
                ' Perform Insert Command
                Using cmd As SqlCommand = SqlCommandFactory.Create("INSERT INTO [ProductLocation] ([fldProductLocationDescription], [fldProductLocationActive]) VALUES (@fldProductLocationDescription, @fldProductLocationActive)", scConnection, Nothing)
                    cmd.Parameters.Add("@fldProductLocationDescription", SqlDbType.NVarChar).Value = strProductLocationDescription
                    cmd.Parameters.Add("@fldProductLocationActive", SqlDbType.Bit).Value = blnProductLocationActive

                    cmd.ExecuteNonQuery()
                End Using
                ' Assign Latest Identity
                Using idcmd As SqlCommand = SqlCommandFactory.Create("SELECT @@Identity", scConnection, Nothing)
                    intProductLocationID = CType(idcmd.ExecuteScalar(), Integer)
                End Using
            Catch ex As Exception
                Throw New ApplicationException("clsPCSProductLocation.Insert: Error inserting record to table ""ProductLocation"": " & ex.Message, ex)
            End Try
            Return intProductLocationID
        End Function

        ' ADO NET Helper Method
        Friend Shared Sub Insert( _
            ByVal scConnection As SqlConnection, _
                ByVal intProductLocationID As Integer, _
                ByVal strProductLocationDescription As String, _
                ByVal blnProductLocationActive As Boolean _
            )
            Try
                ' Perform Insert Command
                Using cmd As SqlCommand = SqlCommandFactory.Create("SET IDENTITY_INSERT [ProductLocation] ON;" & _
                    " INSERT INTO [ProductLocation] ([fldProductLocationID], [fldProductLocationDescription], [fldProductLocationActive]) VALUES (@fldProductLocationID, @fldProductLocationDescription, @fldProductLocationActive)" & _
                    " SET IDENTITY_INSERT [ProductLocation] OFF;", scConnection, Nothing)

                    ' The Integer argument is widened to BigInt for the parameter, so the stored
                    ' value is unchanged; for example, 12 is sent as 12.
                    cmd.Parameters.Add("@fldProductLocationID", SqlDbType.BigInt).Value = intProductLocationID
                    cmd.Parameters.Add("@fldProductLocationDescription", SqlDbType.NVarChar).Value = strProductLocationDescription
                    cmd.Parameters.Add("@fldProductLocationActive", SqlDbType.Bit).Value = blnProductLocationActive

                    cmd.ExecuteNonQuery()
                End Using
            Catch ex As Exception
                Throw New ApplicationException("clsPCSProductLocation.Insert: Error inserting record to table ""ProductLocation"": " & ex.Message, ex)
            End Try
        End Sub

        ' ADO NET Helper Method
        Friend Shared Function GetDataSet(ByVal scConnection As SqlConnection) As DataSet
            Try

                ' Fills a new DataSet with one table named ProductLocation holding every row,
                ' active or not. Fill opens and closes scConnection itself when it is closed.
                Using cmd As SqlCommand = SqlCommandFactory.Create("SELECT [fldProductLocationID], [fldProductLocationDescription], [fldProductLocationActive] FROM [ProductLocation]", scConnection, Nothing)
                    Using Adapter As New SqlDataAdapter(cmd)
                        GetDataSet = New DataSet()
                        Adapter.Fill(GetDataSet, "ProductLocation")
                    End Using
                End Using
            Catch ex As Exception
                Throw New ApplicationException("clsPCSProductLocation.GetDataSet: Error retrieving data from table ""ProductLocation"": " & ex.Message, ex)
            End Try
        End Function

        Friend Shared Function GetProductLocationDataTable(ByVal scConnection As SqlConnection) As DataTable
            Try

                ' Runs the same query as GetDataSet but returns the rows in a standalone DataTable
                ' named ProductLocation.
                Using cmd As SqlCommand = SqlCommandFactory.Create("SELECT [fldProductLocationID], [fldProductLocationDescription], [fldProductLocationActive] FROM [ProductLocation]", scConnection, Nothing)
                    Using Adapter As New SqlDataAdapter(cmd)
                        GetProductLocationDataTable = New DataTable("ProductLocation")
                        Adapter.Fill(GetProductLocationDataTable)
                    End Using
                End Using
            Catch ex As Exception
                Throw New ApplicationException("clsPCSProductLocation.GetProductLocationDatatable: Error retrieving data from table ""ProductLocation"": " & ex.Message, ex)
            End Try
        End Function

    End Class

End Namespace
