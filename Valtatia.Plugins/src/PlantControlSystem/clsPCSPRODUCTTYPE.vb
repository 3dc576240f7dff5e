' Reads and writes the product type lookup table through a SqlConnection supplied by the caller.
' GetDataSet loads the whole table for display or binding. GetID resolves a description to its ID
' and can fall back to the identity-returning Insert function to create a missing row. The Insert
' Sub overload stores a row under an ID chosen by the caller. Failures in GetDataSet and in both
' Insert methods are rethrown as ApplicationException, with the original exception kept as
' InnerException.
Option Explicit On
Option Strict On

Imports System.Data.SqlClient

Namespace PlantControlSystem
Public Class clsPCSPRODUCTTYPE

    ''' <summary>
    ''' Returns every row of the table, unfiltered and unsorted, in a new DataSet whose only table
    ''' is named PRODUCTTYPE. The caller owns the DataSet and should dispose it.
    ''' </summary>
    Shared Friend Function GetDataSet(ByVal scConnection As SqlConnection) As DataSet

        Try

            Dim dsPRODUCTTYPE As DataSet

            Using cmdPRODUCTTYPE As SqlCommand = SqlCommandFactory.Create("SELECT [fldProductTypeID], [fldProductTypeDescription], [fldProductTypeActive], " &
                                                "[fldProductTypeOrder] FROM [PRODUCTTYPE]", scConnection, Nothing)

                Using daPRODUCTTYPE As New SqlDataAdapter(cmdPRODUCTTYPE)
                    dsPRODUCTTYPE = New DataSet
                    daPRODUCTTYPE.Fill(dsPRODUCTTYPE, "PRODUCTTYPE")
                End Using
            End Using

            Return dsPRODUCTTYPE

        Catch ex As Exception
            Throw New ApplicationException("clsPCSPRODUCTTYPE.GetDataSet: Error retrieving data from table ""PRODUCTTYPE"": " & _
                ex.Message, ex)
        End Try

    End Function

    ''' <summary>
    ''' Returns the ID whose description equals strProductType, or -1 when nothing matches and
    ''' blnForceInsert is False. When several rows match, the loop keeps the ID of the last row it
    ''' reads. With blnForceInsert True, a missing description is added as an inactive row, and its
    ''' new ID is returned instead of -1.
    ''' </summary>
    Shared Friend Function GetID(sqlConn As SqlConnection, ByVal strProductType As String, Optional blnForceInsert As Boolean = False) As Integer

        Dim intID As Integer = -1

        Using sqlCmd As SqlCommand = SqlCommandFactory.Create("SELECT fldProductTypeID FROM ProductType " &
                                     "WHERE (fldProductTypeDescription = @fldProductTypeDescription) ", sqlConn, Nothing)

            sqlCmd.Parameters.AddWithValue("@fldProductTypeDescription", strProductType).Value = strProductType

            ' ExecuteReader needs an already open connection. The reader is closed before the
            ' optional Insert because a SqlConnection without multiple active result sets allows
            ' only one open reader at a time.
            Dim sqlDtReader As SqlDataReader = sqlCmd.ExecuteReader

            Do While sqlDtReader.Read()
                intID = CInt(sqlDtReader.Item(0))
            Loop
            sqlDtReader.Close()

            If intID = -1 And blnForceInsert Then
                intID = clsPCSPRODUCTTYPE.Insert(sqlConn, strProductType, False)
            End If

        End Using

        Return intID

    End Function

    ''' <summary>
    ''' Adds a row whose ID is assigned by the server and returns that ID. A failure throws, so this
    ''' path never returns -1.
    ''' </summary>
    Shared Friend Function Insert(ByVal scConnection As SqlConnection, ByVal strProductType As String, ByVal blnfldProductTypeActive As Boolean) As Integer

        Dim ProductTypeId As Integer = -1

        Try

            Using sqlCmd As SqlCommand = SqlCommandFactory.Create("INSERT INTO [ProductType] ([fldProductTypeDescription], [fldProductTypeActive]) " &
                                "VALUES (@fldProductTypeDescription, @fldProductTypeActive)", scConnection, Nothing)
                With sqlCmd.Parameters
                    .Add("@fldProductTypeDescription", SqlDbType.NVarChar).Value = strProductType
                    .Add("@fldProductTypeActive", SqlDbType.Bit).Value = blnfldProductTypeActive
                End With
                sqlCmd.ExecuteNonQuery()
            End Using

            ' @@Identity is read by a second command on the same connection. It gives the last
            ' identity value created in that session, which is the row just inserted unless a
            ' trigger inserted into another identity table.
            Using sqlCmd As SqlCommand = SqlCommandFactory.Create("SELECT @@Identity", scConnection, Nothing)
                ProductTypeId = CInt(sqlCmd.ExecuteScalar)
            End Using

        Catch ex As Exception
            Throw New ApplicationException("clsSMSProductType.Insert: Error inserting record to table ""ProductType"": " & _
                ex.Message, ex)
        End Try

        Return ProductTypeId

    End Function

    ''' <summary>
    ''' Stores a row under intfldProductTypeID instead of a generated ID. IDENTITY_INSERT is
    ''' switched on and off inside this one batch because SQL Server allows it for only one table
    ''' per session at a time. An ID that already exists makes the insert fail, and that failure
    ''' surfaces as ApplicationException.
    ''' </summary>
    Shared Friend Sub Insert(ByVal scConnection As SqlConnection, ByVal intfldProductTypeID As Integer,
                           ByVal strProductType As String, ByVal blnfldProductTypeActive As Boolean)

        Try

            Using sqlCmd As SqlCommand = SqlCommandFactory.Create("SET IDENTITY_INSERT [ProductType] ON;" &
                                " INSERT INTO [ProductType] ([fldProductTypeID], [fldProductTypeDescription], [fldProductTypeActive]) " &
                                "VALUES (@fldProductTypeID, @fldProductTypeDescription, @fldProductTypeActive)" &
                                " SET IDENTITY_INSERT [ProductType] OFF;", scConnection, Nothing)
                With sqlCmd.Parameters
                    .Add("@fldProductTypeID", SqlDbType.Int).Value = intfldProductTypeID
                    .Add("@fldProductTypeDescription", SqlDbType.NVarChar).Value = strProductType
                    .Add("@fldProductTypeActive", SqlDbType.Bit).Value = blnfldProductTypeActive
                End With
                sqlCmd.ExecuteNonQuery()
            End Using

        Catch ex As Exception
            Throw New ApplicationException("clsSMSProductType.Insert: Error inserting record to table ""ProductType"": " & _
                ex.Message, ex)
        End Try

    End Sub

End Class
End Namespace
